// Stand-in for the KPort device and its control, which are not rebuilt here. It carries the
// control's ProgID, so the form wrapper's CreateObject finds it beside the program, and it plays
// back the sessions of a text file named by KPORT_SESSION_FILE as the device's upload.
namespace KPortLib
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Security;
    using System.Threading;

    [ProgId("KPortLib.KPortCtrl")]
    public class KPortCtrl : IKPortCtrl, IConnectionPointContainer, IConnectionPoint
    {
        public const string SessionFileVariable = "KPORT_SESSION_FILE";

        private readonly Dictionary<int, _IKPortCtrlEvents> sinks = new Dictionary<int, _IKPortCtrlEvents>();
        private int lastCookie;
        private volatile bool closed;

        /// <summary>
        /// Answers later, on a thread of its own, as the device does: one StatusUpdate a session,
        /// then DataAvailable with the whole file, or HandleError when there is no file.
        /// </summary>
        public object UploadData(string comPort, int deviceId, string protocolId, string sessions, int flags)
        {
            this.closed = false;
            new Thread(() => this.PlayBack(deviceId)) { IsBackground = true }.Start();
            return 0;
        }

        /// <summary>
        /// Stops the playback; it does not wait, since DataAvailable's handler calls it from the
        /// playback thread.
        /// </summary>
        public void Close()
        {
            this.closed = true;
        }

        private void PlayBack(int deviceId)
        {
            string path = Environment.GetEnvironmentVariable(SessionFileVariable);
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
            {
                this.Raise(sink => sink.HandleError("<error><msg>" + SecurityElement.Escape("No sessions could be read from the device (" + SessionFileVariable + " = " + path + ").") + "</msg></error>"));
                return;
            }
            string data = File.ReadAllText(path);
            string label = deviceId == 21 ? "Record " : "Segment ";
            int session = 0;
            foreach (string line in data.Split('\n').Where(l => l.StartsWith("@")))
            {
                session++;
                this.Raise(sink => sink.StatusUpdate(label + session + ": " + line.Trim()));
            }
            this.Raise(sink => sink.DataAvailable(data));
        }

        private void Raise(Action<_IKPortCtrlEvents> send)
        {
            if (this.closed)
            {
                return;
            }
            _IKPortCtrlEvents[] current;
            lock (this.sinks)
            {
                current = this.sinks.Values.ToArray();
            }
            foreach (_IKPortCtrlEvents sink in current)
            {
                send(sink);
            }
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != typeof(_IKPortCtrlEvents).GUID)
            {
                throw new ArgumentException("The control has no connection point for " + riid);
            }
            ppCP = this;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            lock (this.sinks)
            {
                pdwCookie = ++this.lastCookie;
                this.sinks.Add(pdwCookie, (_IKPortCtrlEvents)pUnkSink);
            }
        }

        public void Unadvise(int dwCookie)
        {
            lock (this.sinks)
            {
                this.sinks.Remove(dwCookie);
            }
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotImplementedException();
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            throw new NotImplementedException();
        }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
        {
            throw new NotImplementedException();
        }

        public void EnumConnections(out IEnumConnections ppEnum)
        {
            throw new NotImplementedException();
        }
    }
}
