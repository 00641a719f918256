/*
 * A serializable base class runs the subclass's Init from its own constructor and stores the
 * returned bool as Initialized. CPMSWebServiceInfo uses this to create a fresh session-info object
 * and clear its request fields.
 */
using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public abstract class CBaseWorkingClass
    {
        bool m_bInitialized = false;

        public abstract bool Init();

        public bool Initialized
        {
            get { return m_bInitialized; }
            set { m_bInitialized = value; }
        }

        public CBaseWorkingClass()
        {
            Initialized = false;
            // Init is a virtual call made before any derived constructor body runs, so an override
            // must not depend on state set in that body.
            Initialized = Init();
        }
    }

    [Serializable]
    public class CPMSWebServiceInfo:CBaseWorkingClass
    {
        public eWSFunctions wsRequested = eWSFunctions.None;
        public CSessionAuthenticationInfo UserInfo;
        public KeyMsgResponse KeyResponse = null;
        public object RequestObject = null;

        public CPMSWebServiceInfo()
            : base()
        {
            
        }

        public override bool Init()
        {
            UserInfo = new CSessionAuthenticationInfo();
            RequestObject = null;
            wsRequested = eWSFunctions.None;
            return true;
        }
    }
}
