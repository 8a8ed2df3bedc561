/*
 * Checks that each event-args type hands a handler exactly what it was built with. Each test
 * subscribes a handler that captures the args, raises the class's own event directly, and compares
 * the captured source id and payload. For frames the payload is compared as bytes after a Base64
 * round trip; for errors it must be the very same exception instance.
 */
using System;
using System.IO;
using MjpegProcessor;
using Xunit;

public class EventArgsTests
{
    event EventHandler<WebHMIFrameReadyEventArgs> FrameReady;
    event EventHandler<WebHMIErrorEventArgs> Error;

    [Fact]
    public void FrameReadyCarriesFrameAndSource()
    {
        WebHMIFrameReadyEventArgs received = null;
        FrameReady += (s, e) => received = e;
        FrameReady(this, new WebHMIFrameReadyEventArgs { FrameBase64 = Convert.ToBase64String(new byte[] { 1, 2, 3 }), sourceId = "cam1" });
        Assert.Equal("cam1", received.sourceId);
        Assert.Equal(new byte[] { 1, 2, 3 }, Convert.FromBase64String(received.FrameBase64));
    }

    [Fact]
    public void ErrorCarriesExceptionAndSource()
    {
        var ex = new IOException("stream closed");
        WebHMIErrorEventArgs received = null;
        Error += (s, e) => received = e;
        Error(this, new WebHMIErrorEventArgs(ex, "cam2"));
        Assert.Equal("cam2", received.sourceId);
        Assert.Same(ex, received.GetException());
    }
}
