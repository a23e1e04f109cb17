namespace PridaDex {
    /// <summary>
    /// structure that contains a http response
    /// </summary>
    public struct HttpResponse
    {
        /// <summary>
        /// status type of response
        /// </summary>

        public int StatusCode;
        /// <summary>
        /// status text of response
        /// </summary>

        public string StatusText;
        /// <summary>
        /// response header
        /// </summary>

        public string Header;
        /// <summary>
        /// response html text
        /// </summary>

        public string Html;
        /// <summary>
        /// response reply text if send is redirected
        /// </summary>

        public string ReplyPage;
        /// <summary>
        /// error code for html requests
        /// </summary>

        public int ErrorCode;
        /// <summary>
        /// error message for html requests
        /// </summary>

        public string ErrorMessage;

        /// <summary>
        /// Assign a HttpResponse to another
        /// </summary>
        /// <param name="source">source</param>
        public void Assign(HttpResponse source)
        {
            // HttpResponse is a struct, so this copies every field into the receiver; the strings
            // are shared, not copied.
            StatusCode = source.StatusCode;
            StatusText = source.StatusText;
            Header = source.Header;
            Html = source.Html;
            ReplyPage = source.ReplyPage;
            ErrorCode = source.ErrorCode;
            ErrorMessage = source.ErrorMessage;
        }


        /// <summary>
        /// Set default values for HttpResponse
        /// </summary>
        public void Clear()
        {
            // Strings are set to "" rather than null so callers can search Html without a null
            // check.
            StatusCode = 0;
            StatusText = "";
            Header = "";
            Html = "";
            ReplyPage = "";
            ErrorCode = 0;
            ErrorMessage = "";
        }
    }
}
