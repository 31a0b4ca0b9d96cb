/*
 * Serves one client at a time over a message-mode named pipe. Listen starts an asynchronous wait
 * for a connection and blocks on readDone until the connection callback has read one whole
 * message, passed it to ConnectHandle, written back any non-blank reply and disconnected. The
 * pipe, read buffer and event are shared across calls, so Listen has to be called again for each
 * next client. Exceptions raised on the callback thread, including those rethrown by ReadData, are
 * passed to ExceptHandle instead of reaching the caller.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;

namespace CommNamePipe
{
    internal class PipeServer
    {
        private NamedPipeServerStream _pipe;
        private readonly Encoding encoding = Encoding.Unicode;
        /// <summary>
        /// Auto-reset, so each set releases one Listen call and the next Listen blocks again.
        /// </summary>
        private readonly AutoResetEvent readDone = new AutoResetEvent(false);
        private const int PipeInBufferSize = 4096;
        private const int PipeOutBufferSize = 65535;
        /// <summary>
        /// Reused for every read, so a message longer than 4096 bytes arrives in several chunks.
        /// </summary>
        private readonly byte[] data = new byte[PipeInBufferSize];
        

        public PipeServer(string pipeName)
        {
            try
            {
                // This is the only rule in the pipe's security, so only the current user's account
                // is granted read/write access.
                var pipeAc = new PipeAccessRule(
                    WindowsIdentity.GetCurrent().User,
                    PipeAccessRights.ReadWrite,
                    AccessControlType.Allow);
                var pipeSec = new PipeSecurity();
                pipeSec.AddAccessRule(pipeAc);

                // Message mode is needed for IsMessageComplete in ReadData, and the Asynchronous
                // option is needed for BeginWaitForConnection. The third argument allows at most
                // 10 server instances of this name.
                _pipe = new NamedPipeServerStream(pipeName, PipeDirection.InOut, 10,
                    PipeTransmissionMode.Message, PipeOptions.WriteThrough | PipeOptions.Asynchronous,
                    PipeInBufferSize, PipeOutBufferSize, pipeSec);
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message,ex);
            }
        }

        /// <summary>
        /// Receives the decoded request and returns the reply; a null or whitespace reply means
        /// nothing is written back.
        /// </summary>
        public Func<string, string> ConnectHandle;
        public Action<Exception> ExceptHandle { get; set; }

        public void Listen()
        {
            try
            {
                _pipe.BeginWaitForConnection(WaitForConnectionCallback, _pipe);
                // Released only from ReadData's finally block, after the message has been handled
                // and the pipe disconnected.
                readDone.WaitOne();
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message,ex);
            }
        }

        private void WaitForConnectionCallback(IAsyncResult ar)
        {
            try
            {
                var pipeServer = (NamedPipeServerStream) ar.AsyncState;
                pipeServer.EndWaitForConnection(ar);
                ReadData();
            }
            catch (Exception ex)
            {
                ExceptHandle?.Invoke(ex);
            }
        }

        private void ReadData()
        {
            try
            {
                var dataCount = _pipe.Read(data, 0, data.Length);
                // A zero-byte read ends the exchange; the finally block still disconnects and
                // signals Listen.
                if (dataCount <= 0) return;

                var message = new MemoryStream();
                message.Write(data, 0, dataCount);
                // Gathers the rest of one message. For example, a 10000-byte message is read as
                // 4096, 4096 and then 1808 bytes, and IsMessageComplete becomes true only after
                // the last chunk.
                while (!_pipe.IsMessageComplete && (dataCount = _pipe.Read(data, 0, data.Length)) > 0)
                    message.Write(data, 0, dataCount);

                // Decodes as UTF-16, so clients must send UTF-16 text.
                var msg = encoding.GetString(message.ToArray());
                var response = ConnectHandle?.Invoke(msg);
                if (string.IsNullOrWhiteSpace(response)) return;

                var sendData = encoding.GetBytes(response);
                _pipe.Write(sendData,0,sendData.Length);
                _pipe.Flush();
                // Waits until the client has read the reply, so the Disconnect below does not
                // discard unread data.
                _pipe.WaitForPipeDrain();
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message,ex);
            }
            finally
            {
                // Frees the instance for the next connection before waking Listen.
                _pipe.Disconnect();
                readDone.Set();
            }
        }

        public void SendData(string data)
        {
            try
            {
                if (!_pipe.IsConnected || !_pipe.CanWrite) return;

                // Appends a space and the local time, so "ok" is sent as "ok" followed by a space
                // and the current date and time.
                var message = data + " " + DateTime.Now;
                var sendData = encoding.GetBytes(message);
                _pipe.Write(sendData, 0, sendData.Length);
                _pipe.Flush();
                _pipe.WaitForPipeDrain();
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message,ex);
            }
            finally
            {
                try
                {
                    _pipe.Disconnect();
                }
                catch (InvalidOperationException)
                {
                    // not connected, or ReadData has already disconnected it
                }
                // Blocks this thread until the next client's message has been handled.
                Listen();
            }
        }
    }
}
