// Stand-in for the lock server's client interfaces (KIM.EPLEX.BLayer, KIM.Wireless.BLayer.ServerInterface):
// the session information and the remote objects' interfaces that EPlexIntegration calls through
// remoting proxies. The server itself is not here (see the GenuineChannels stand-in).
using System;
using System.Data;

namespace KIM.EPLEX.BLayer.Common
{
    public enum ClientTypeEnum : ulong { eClientTypeUninitialized = 0, eClientTypeClientAuthenticationManager = 1 }
}

namespace KIM.EPLEX.BLayer.EPLEXTools
{
    /// <summary>Lock user types, as the lock database's USERTYPEID column holds them (numbering of this stand-in).</summary>
    public enum UserTypes { MasterUser = 1, ManagerUser, CareroomUser, ServiceUser, UserUser, GuestUser, FleetUser, ZigbeeUser }

    /// <summary>Time conversions of the lock records.</summary>
    public static class EPlexConvert
    {
        /// <summary>Seconds from 2000-01-01 to the time, both in UTC; 0 for earlier times.</summary>
        public static long ToSecondsSinceY2K(DateTime time)
        {
            var since = time.ToUniversalTime() - new DateTime(2000, 1, 1).ToUniversalTime();
            return since.Ticks > 0 ? (long)since.TotalSeconds : 0;
        }
    }

    /// <summary>What a session on the lock server is: who, where, which ticket.</summary>
    [Serializable]
    public class CSessionAuthenticationInfo
    {
        public uint OperatorID { get; set; }
        public ulong OperatorType { get; set; }
        public ulong ClientType { get; set; }
        public ulong SessionTicket { get; set; }
        public uint SiteID { get; set; }
        public string Workstation { get; set; }
        public KIM.GEN.Tools.eSymelorLanguages Language { get; set; }

        public bool Init()
        {
            OperatorID = 0; OperatorType = 0; ClientType = 0; SiteID = 0; Workstation = null;
            SessionTicket = KIM.GEN.Common.INVALID_SESSION_TICKET;
            Language = KIM.GEN.Tools.eSymelorLanguages.eLanguageEnglishCanadian;
            return true;
        }
    }
}

namespace KIM.EPLEX.BLayer.ServerInterfaces
{
    using KIM.EPLEX.BLayer.EPLEXTools;
    using KIM.GEN.Tools;

    public interface IEPLEXConfigurator
    {
        bool GetIsEPlexServiceReady();
        KIMTools.eMonRetCodes IsResetMasterUser(string userName, string password, ref CSessionAuthenticationInfo session);
        KIMTools.eMonRetCodes Login(string userName, string password, ref CSessionAuthenticationInfo session, bool newSession, bool fromWeb);
        KIMTools.eMonRetCodes Logout(CSessionAuthenticationInfo session);
    }

    public interface IEPLEXLockManagement
    {
        bool SendClearFirmwareCommand(CSessionAuthenticationInfo session, ushort gatewayID, bool isLegacy);
        bool SendFirmwareUpdateCommand(CSessionAuthenticationInfo session, ushort gatewayID, bool isLegacy);
    }
}

namespace KIM.Wireless.BLayer.ServerInterface
{
    using KIM.EPLEX.BLayer.EPLEXTools;

    /// <summary>Takes a wireless command message (CWirelessCommandMessage) for the locks of a session.</summary>
    public interface IWirelessCommandInterface
    {
        void SendCommand(CSessionAuthenticationInfo session, object commandMessage);
    }

    public interface IWirelessInterface { }

    /// <summary>Sends a lockdown command (an eWirelessCommandType) to the doors listed in the table.</summary>
    public interface IWirelessWebServiceAPI
    {
        void SendEmergencyCommand(DataTable doors, object lockdownCommand);
    }
}
