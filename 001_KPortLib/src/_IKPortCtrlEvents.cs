namespace KPortLib
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The events the KPort control raises through its connection point.
    /// </summary>
    [Guid("8c81e30f-eda7-44c6-a0bf-e9ff3d765f54"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _IKPortCtrlEvents
    {
        void DataAvailable(string xmlSessionData);

        void StatusUpdate(string bstrStatusXML);

        void HandleError(string bstrErrorMessage);
    }

    public delegate void _IKPortCtrlEvents_DataAvailableEventHandler(string xmlSessionData);

    public delegate void _IKPortCtrlEvents_StatusUpdateEventHandler(string bstrStatusXML);

    public delegate void _IKPortCtrlEvents_HandleErrorEventHandler(string bstrErrorMessage);

    /// <summary>
    /// The add_ and remove_ methods that _IKPortCtrlEvents_EventProvider writes out.
    /// </summary>
    public interface _IKPortCtrlEvents_Event
    {
        void add_DataAvailable(_IKPortCtrlEvents_DataAvailableEventHandler handler);

        void remove_DataAvailable(_IKPortCtrlEvents_DataAvailableEventHandler handler);

        void add_StatusUpdate(_IKPortCtrlEvents_StatusUpdateEventHandler handler);

        void remove_StatusUpdate(_IKPortCtrlEvents_StatusUpdateEventHandler handler);

        void add_HandleError(_IKPortCtrlEvents_HandleErrorEventHandler handler);

        void remove_HandleError(_IKPortCtrlEvents_HandleErrorEventHandler handler);
    }

    /// <summary>
    /// One sink advised on the connection point. It holds one handler; the other two stay null.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _IKPortCtrlEvents_SinkHelper : _IKPortCtrlEvents
    {
        public int m_dwCookie;
        public _IKPortCtrlEvents_DataAvailableEventHandler m_DataAvailableDelegate;
        public _IKPortCtrlEvents_StatusUpdateEventHandler m_StatusUpdateDelegate;
        public _IKPortCtrlEvents_HandleErrorEventHandler m_HandleErrorDelegate;

        internal _IKPortCtrlEvents_SinkHelper()
        {
        }

        public void DataAvailable(string xmlSessionData)
        {
            if (this.m_DataAvailableDelegate != null)
            {
                this.m_DataAvailableDelegate(xmlSessionData);
            }
        }

        public void StatusUpdate(string bstrStatusXML)
        {
            if (this.m_StatusUpdateDelegate != null)
            {
                this.m_StatusUpdateDelegate(bstrStatusXML);
            }
        }

        public void HandleError(string bstrErrorMessage)
        {
            if (this.m_HandleErrorDelegate != null)
            {
                this.m_HandleErrorDelegate(bstrErrorMessage);
            }
        }
    }

    /// <summary>
    /// The KPort control's own methods.
    /// </summary>
    public interface IKPortCtrl
    {
        /// <summary>
        /// Starts reading the sessions from the device. The control answers later through its
        /// events: StatusUpdate while it reads, then DataAvailable, or HandleError.
        /// </summary>
        object UploadData(string comPort, int deviceId, string protocolId, string sessions, int flags);

        void Close();
    }
}
