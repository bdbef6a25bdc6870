/*
 * Gives Windows Forms code sender-and-argument events for the KPort control. Each of the three
 * argument classes carries the single string the control passes with DataAvailable, StatusUpdate
 * or HandleError. The delegates here add a sender, unlike the KPortLib delegates of the same
 * names, which take only that string. AxKPortCtrl needs EndInit to have run before UploadData or
 * Close, because only EndInit sets the control those two forward to.
 */
namespace AxKPortLib
{
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using KPortLib;

    public delegate void _IKPortCtrlEvents_DataAvailableEventHandler(object sender, _IKPortCtrlEvents_DataAvailableEvent e);

    public delegate void _IKPortCtrlEvents_StatusUpdateEventHandler(object sender, _IKPortCtrlEvents_StatusUpdateEvent e);

    public delegate void _IKPortCtrlEvents_HandleErrorEventHandler(object sender, _IKPortCtrlEvents_HandleErrorEvent e);

    public class _IKPortCtrlEvents_DataAvailableEvent
    {
        public string xmlSessionData;

        public _IKPortCtrlEvents_DataAvailableEvent(string xmlSessionData)
        {
            this.xmlSessionData = xmlSessionData;
        }
    }

    public class _IKPortCtrlEvents_StatusUpdateEvent
    {
        public string bstrStatusXML;

        public _IKPortCtrlEvents_StatusUpdateEvent(string bstrStatusXML)
        {
            this.bstrStatusXML = bstrStatusXML;
        }
    }

    public class _IKPortCtrlEvents_HandleErrorEvent
    {
        public string bstrErrorMessage;

        public _IKPortCtrlEvents_HandleErrorEvent(string bstrErrorMessage)
        {
            this.bstrErrorMessage = bstrErrorMessage;
        }
    }

    /// <summary>
    /// Hosts the KPort control on a form. There is no working AxHost here, so this is a plain
    /// Control: EndInit makes the control by its ProgID and attaches to its three events through
    /// the event provider, and each event is raised again with this wrapper as its sender.
    /// </summary>
    public class AxKPortCtrl : Control, ISupportInitialize
    {
        public const string ProgId = "KPortLib.KPortCtrl";

        /// <summary>
        /// Set only by EndInit. UploadData and Close call through it without a check, so either one
        /// fails if EndInit has not run yet.
        /// </summary>
        private IKPortCtrl ocx;

        public event _IKPortCtrlEvents_DataAvailableEventHandler DataAvailable;

        public event _IKPortCtrlEvents_StatusUpdateEventHandler StatusUpdate;

        public event _IKPortCtrlEvents_HandleErrorEventHandler HandleError;

        public AxHost.State OcxState { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            object control = Microsoft.VisualBasic.Interaction.CreateObject(ProgId);
            this.ocx = (IKPortCtrl)control;
            // The provider attaches to the control's connection point. Each add_ call below
            // advises its own sink, which holds just the one handler it was given.
            _IKPortCtrlEvents_EventProvider events = new _IKPortCtrlEvents_EventProvider(control);
            // Each lambda reads the wrapper's event only when the control fires, so handlers
            // attached after EndInit still receive it. With no handler attached, the ?. skips the
            // raise.
            events.add_DataAvailable(data => this.DataAvailable?.Invoke(this, new _IKPortCtrlEvents_DataAvailableEvent(data)));
            events.add_StatusUpdate(status => this.StatusUpdate?.Invoke(this, new _IKPortCtrlEvents_StatusUpdateEvent(status)));
            events.add_HandleError(message => this.HandleError?.Invoke(this, new _IKPortCtrlEvents_HandleErrorEvent(message)));
        }

        /// <summary>
        /// Passes the call straight to the control. Per IKPortCtrl, the outcome arrives later
        /// through StatusUpdate, DataAvailable or HandleError rather than through this return
        /// value.
        /// </summary>
        public virtual object UploadData(string comPort, int deviceId, string protocolId, string sessions, int flags)
        {
            return this.ocx.UploadData(comPort, deviceId, protocolId, sessions, flags);
        }

        public virtual void Close()
        {
            this.ocx.Close();
        }
    }
}
