/*
 * Error event data that pairs an exception with the identifier of its source.
 */
namespace MjpegProcessor
{
    using System;
    using System.IO;

    public class WebHMIErrorEventArgs : ErrorEventArgs
    {
        public WebHMIErrorEventArgs(Exception exception, string sourceId) : base(exception)
        {
            this.sourceId = sourceId;
        }

        /// <summary>
        /// Stored exactly as given to the constructor, null included.
        /// </summary>
        public string sourceId;
    }
}
