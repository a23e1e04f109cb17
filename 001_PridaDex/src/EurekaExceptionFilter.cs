/*
 * Holds the settings of one exception filter rule as plain properties with no behaviour of their
 * own. It stores the match criteria (exception class name, message text and exception type) and
 * what to apply on a match (dialog type, handler type and action type), plus an Active switch.
 */
using System.Windows.Forms;

namespace PridaDex
{
	public class EurekaExceptionFilter
	{
        /// <summary>
        /// By default a new filter is active, matches unhandled exceptions with empty class name
        /// and message, leaves the dialog unchanged, takes no action and uses handler fhtNorteRen.
        /// </summary>
        private FilterActionType __ActionType = FilterActionType.fatNone;
        private bool __Active = true;
        private FilterDialogType __DialogType = FilterDialogType.fdtUnchanged;
        private string __ExceptionClassName = "";
        private string __ExceptionMessage = "";
        private FilterExceptionType __ExceptionType = FilterExceptionType.fetUnhandled;
        private FilterHandlerType __HandlerType = FilterHandlerType.fhtNorteRen;
        public bool Active {
            get {
                return __Active;
            }
            set {
                __Active = value;
            }
        }
        public string ExceptionClassName {
            get {
                return __ExceptionClassName;
            }
            set {
                __ExceptionClassName = value;
            }
        }
        public string ExceptionMessage {
            get {
                return __ExceptionMessage;
            }
            set {
                __ExceptionMessage = value;
            }
        }
        public FilterExceptionType ExceptionType {
            get {
                return __ExceptionType;
            }
            set {
                __ExceptionType = value;
            }
        }
        public FilterDialogType DialogType {
            get {
                return __DialogType;
            }
            set {
                __DialogType = value;
            }
        }
        public FilterHandlerType HandlerType {
            get {
                return __HandlerType;
            }
            set {
                __HandlerType = value;
            }
        }
        public FilterActionType ActionType {
            get {
                return __ActionType;
            }
            set {
                __ActionType = value;
            }
        }
    }
}
