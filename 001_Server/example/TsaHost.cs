/*
 * Serves time-stamp requests over HTTP, one at a time on a single background thread. Each POST
 * body is read whole, passed to TSAManager.GetResponse, and the reply is written back with a fixed
 * content length. Any other method gets 405 with no body. Main starts the listener on args[0] and
 * then sleeps forever, because the background thread alone would not keep the process running.
 */
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace PrinoRen.TimeStamp.Server.Example
{
    /// <summary>
    /// The server's example: answers each time-stamp request POSTed to the prefix given,
    /// e.g. http://127.0.0.1:8318/tsa/, with TSAManager.GetResponse.
    /// </summary>
    public static class TsaHost
    {
        public static void Main(string[] args)
        {
            Start(args[0]);
            Console.WriteLine("Time-stamp server listening on " + args[0]);
            Thread.Sleep(Timeout.Infinite);
        }

        public static HttpListener Start(string prefix)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            new Thread(() =>
            {
                // Once the listener is stopped, GetContext throws and the filter swallows only
                // that exception; anything thrown while still listening escapes the thread.
                try
                {
                    while (listener.IsListening)
                        Answer(listener.GetContext());
                }
                catch (Exception) when (!listener.IsListening) { }
            }) { IsBackground = true }.Start();
            // The caller can stop the loop through the returned listener.
            return listener;
        }

        static void Answer(HttpListenerContext context)
        {
            // Disposing the response closes it and sends it, so the 405 early return still answers
            // the client.
            using (HttpListenerResponse response = context.Response)
            {
                if (context.Request.HttpMethod != "POST")
                {
                    response.StatusCode = 405;
                    return;
                }
                var request = new MemoryStream();
                context.Request.InputStream.CopyTo(request);
                byte[] reply = TSAManager.GetResponse(request.ToArray());
                response.ContentType = "application/timestamp-reply";
                // Chunking is off, so the exact length must be set before anything is written.
                response.SendChunked = false;
                response.ContentLength64 = reply.Length;
                response.OutputStream.Write(reply, 0, reply.Length);
            }
        }
    }
}
