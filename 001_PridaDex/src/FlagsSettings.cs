/*
 * Turns one flag of an enum option value on or off and returns the new value, with one identical
 * helper for each of four option enums.
 */
namespace PridaDex
{
    public static class FlagsSettings
    {
        public static ShowOption SetShowOption(ShowOption options, ShowOption flag, bool state)
        {
            // For example, options 6 and flag 2 give 6 when state is true and 4 when false.
            return state ? (options | flag) : (options & (~flag));
        }

        public static CommonSendOptions SetCommonSendOptions(CommonSendOptions options, CommonSendOptions flag, bool state)
        {
            return state ? (options | flag) : (options & (~flag));
        }

        public static ExceptionDialogOptions SetExceptionDialogOptions(ExceptionDialogOptions options, ExceptionDialogOptions flag, bool state)
        {
            return state ? (options | flag) : (options & (~flag));
        }

        public static LogOptions SetLogOptions(LogOptions options, LogOptions flag, bool state)
        {
            return state ? (options | flag) : (options & (~flag));
        }
    }
}
