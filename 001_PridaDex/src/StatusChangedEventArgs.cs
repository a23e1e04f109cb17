namespace PridaDex {
    using System;

    /// <summary>
    /// Carries the status text of a report being sent.
    /// </summary>
    public class StatusChangedEventArgs : EventArgs {
        private readonly string status;
        
        public StatusChangedEventArgs(string status) {
            this.status = status;
        }
        
        public string Status {
            get {
                return status;
            }
        }
    }
}
