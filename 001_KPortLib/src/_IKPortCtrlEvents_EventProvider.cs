/*
 * Connects .NET event handlers to a COM object's connection point for the _IKPortCtrlEvents
 * interface. The connection point is looked up lazily on the first add, and each added handler
 * gets its own sink helper that is advised to obtain a cookie. The helper, holding that cookie and
 * one delegate, is kept in a list. A remove finds the first helper whose delegate matches,
 * unadvises its cookie, and if it was the only helper, releases the connection point and clears
 * the list so the next add starts over. All adds and removes lock on the instance itself.
 */
namespace KPortLib
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;

    internal sealed class _IKPortCtrlEvents_EventProvider : _IKPortCtrlEvents_Event, IDisposable
    {
        /// <summary>
        /// Set once by the constructor and read only by Init to find the connection point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// One sink helper per added handler, in subscription order; null before the first add and
        /// again after the last helper is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// A null value tells the add methods to call Init first.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Assumes the container is non-null; it replaces any earlier helper list with an empty
        /// one, which is consistent only because it runs when the connection point is null.
        /// </summary>
        private void Init()
        {
            IConnectionPoint point = null;
            // The interface ID of the event interface whose connection point is looked up.
            Guid riid = typeof(_IKPortCtrlEvents).GUID;
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out point);
            this.m_ConnectionPoint =  point;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Adding the same handler twice advises two helpers with separate cookies, and each remove
        /// then takes out only one of them.
        /// </summary>
        public void add_DataAvailable(_IKPortCtrlEvents_DataAvailableEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // The lockTaken flag lets the finally block exit the monitor only if it was
                // actually entered.
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IKPortCtrlEvents_SinkHelper item = new _IKPortCtrlEvents_SinkHelper();
                int pdwCookie = 0;
                // The helper is passed as the sink, and the returned cookie identifies this
                // subscription for a later Unadvise; if Advise throws, the helper is never added
                // to the list.
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_DataAvailableDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same steps as add_DataAvailable, but the new helper carries only the error delegate, so
        /// its other delegate slots stay null.
        /// </summary>
        public void add_HandleError(_IKPortCtrlEvents_HandleErrorEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IKPortCtrlEvents_SinkHelper item = new _IKPortCtrlEvents_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_HandleErrorDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same steps again, filling only the status-update delegate of its own helper.
        /// </summary>
        public void add_StatusUpdate(_IKPortCtrlEvents_StatusUpdateEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IKPortCtrlEvents_SinkHelper item = new _IKPortCtrlEvents_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_StatusUpdateDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// The cast throws if the object does not implement IConnectionPointContainer; no
        /// connection point is sought until a handler is added.
        /// </summary>
        public _IKPortCtrlEvents_EventProvider(object container)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer)container;
        }

        /// <summary>
        /// C# cannot call Finalize directly, so it is invoked through reflection, and later
        /// finalization by the GC is then suppressed.
        /// </summary>
        public void Dispose()
        {
            typeof(object).GetMethod("Finalize", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(this, null);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Searches from the front for the first helper whose DataAvailable delegate equals the
        /// handler; helpers made for other events have null there and are skipped, and if nothing
        /// matches, nothing changes.
        /// </summary>
        public void remove_DataAvailable(_IKPortCtrlEvents_DataAvailableEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                // A null list means no handlers are subscribed, so removing is a no-op.
                if (this.m_aEventSinkHelpers != null)
                {
                    // The count is taken before any removal; the loop breaks straight after
                    // removing, so the stale count is never used to index the shrunken list.
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _IKPortCtrlEvents_SinkHelper helper = (_IKPortCtrlEvents_SinkHelper)this.m_aEventSinkHelpers[index];
                            if ((helper.m_DataAvailableDelegate != null) && helper.m_DataAvailableDelegate.Equals(handler))
                            {
                                // The helper leaves the list before Unadvise runs, so if Unadvise
                                // throws, the list no longer holds it.
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Example: with one helper, count is 1, so the connection point is
                                // released and both fields become null, and the next add calls
                                // Init again; with three helpers, count is 3 and the connection
                                // stays open for the remaining two.
                                if (count <= 1)
                                {
                                    // Drops this wrapper's reference to the COM connection point
                                    // before the field is cleared.
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same search and teardown as remove_DataAvailable, matching on the error delegate slot.
        /// </summary>
        public void remove_HandleError(_IKPortCtrlEvents_HandleErrorEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _IKPortCtrlEvents_SinkHelper helper = (_IKPortCtrlEvents_SinkHelper)this.m_aEventSinkHelpers[index];
                            if ((helper.m_HandleErrorDelegate != null) && helper.m_HandleErrorDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same search and teardown again, matching on the status-update delegate slot.
        /// </summary>
        public void remove_StatusUpdate(_IKPortCtrlEvents_StatusUpdateEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _IKPortCtrlEvents_SinkHelper helper = (_IKPortCtrlEvents_SinkHelper)this.m_aEventSinkHelpers[index];
                            if ((helper.m_StatusUpdateDelegate != null) && helper.m_StatusUpdateDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }
    }
}
