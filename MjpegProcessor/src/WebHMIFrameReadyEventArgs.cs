/*
 * Holds a frame string and its source identifier; both public fields start as null.
 */
namespace MjpegProcessor
{
    using System;

    public class WebHMIFrameReadyEventArgs : EventArgs
    {
        public string FrameBase64;
        public string sourceId;
    }
}
