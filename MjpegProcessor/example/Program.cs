/*
 * Subscribes a console handler to each of two static events, then raises each one once: a
 * four-byte frame sent as Base64 from cam1 and an IOException from cam2. The handlers print the
 * decoded byte count (4 here) and the exception message.
 */
using System;
using System.IO;
using MjpegProcessor;

// Raises one frame-ready event and one error event, and prints what the handlers receive.
class Program
{
    static event EventHandler<WebHMIFrameReadyEventArgs> FrameReady;
    static event EventHandler<WebHMIErrorEventArgs> Error;

    static void Main()
    {
        FrameReady += (sender, e) =>
            Console.WriteLine($"frame from {e.sourceId}: {Convert.FromBase64String(e.FrameBase64).Length} bytes");
        Error += (sender, e) =>
            Console.WriteLine($"error from {e.sourceId}: {e.GetException().Message}");

        byte[] frame = { 0xFF, 0xD8, 0xFF, 0xD9 };
        FrameReady?.Invoke(null, new WebHMIFrameReadyEventArgs { FrameBase64 = Convert.ToBase64String(frame), sourceId = "cam1" });
        Error?.Invoke(null, new WebHMIErrorEventArgs(new IOException("stream closed"), "cam2"));
    }
}
