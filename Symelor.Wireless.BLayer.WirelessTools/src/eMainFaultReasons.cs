using Symelor.Framework.Toolbox;
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
   
    /// <summary>
    /// All faults to execute from Message Hub Lodging implementation.
    /// </summary>
    [Serializable]
    public enum eMainFaultReasons
    {
        #region EncoderServiceFaults
        /// <summary>
        /// EncoderServiceFaults
        /// </summary>
        [StringValueAttribute("Encoder request response.")]
        EncoderMsg = 10000,
        /// <summary>
        /// The user was not passed in the credential or password
        /// </summary>
        [StringValueAttribute("User credentials Username or Password was not provided.")]
        UserCredentialsNotProvided = 10001,
        /// <summary>
        /// Failure triggered (not a fault) when the PMS service did not respond in a given time.
        /// </summary>
        [StringValueAttribute("Messenger PMS Service did not respond.")]
        MessengerPMSServiceNoResponse = 10002,
        /// <summary>
        /// Operation usage failure triggered. This failure represents the moment of the 
        /// invalid parameter passed.
        /// </summary>
        [StringValueAttribute("A Parameter received was invalid.")]
        InvalidWSParameter = 10003,
        /// <summary>
        /// Generic error to trigger when the request of encoding failed due
        /// to some unexpected moment in the code.
        /// </summary>
        [StringValueAttribute("Messenger encoding request failed.")]
        ExceptionRequestFailed = 10005,
        /// <summary>
        /// Operator msg not present.
        /// </summary>
        [StringValueAttribute("PMS Terminal ID not provided.")]
        NoCallerID = 10006,
        /// <summary>
        /// Request msg not present.
        /// </summary>
        [StringValueAttribute("Request message not provided.")]
        NoRequestMsg = 10007,
        /// <summary>
        /// Busy processing previous request from this caller.
        /// </summary>
        [StringValueAttribute("Busy processing previous request from this caller.")]
        BusyProcessingPreviousRequest = 10008,
        /// <summary>
        /// If the caller ID process the first request but doesn't not find it back
        /// again in the consumer for any reason.
        /// </summary>
        [StringValueAttribute("Caller request was lost.")]
        CallerRequestWasLost = 10009,
        /// <summary>
        /// The caller request is not the same as the original request.
        /// </summary>
        [StringValueAttribute("Caller request not same as original request.")]
        CallerRequestNotTheSame = 10010,
        /// <summary>
        /// Room not found in database configuration request.
        /// </summary>
        [StringValueAttribute("Room not found in database configuration.")]
        RoomNumberNotFound = 10011,
        /// <summary>
        /// Maximum number of share reach, 3 max.
        /// </summary>
        [StringValueAttribute("Maximum number of shared users has been reached.")]
        MaxSharedReached = 10012,
        /// <summary>
        /// Reservation has failed for a specific room in the persistance
        /// database.
        /// </summary>
        [StringValueAttribute("Set Reservation of room failed in database.")]
        FailedSetReservation = 10013,
        /// <summary>
        /// Unable to register a new Terminal ID for the request Op.
        /// </summary>
        [StringValueAttribute("Unable to register session for PMS terminal ID.")]
        UnableToRegisterSessionForPMSTerminalID = 10014,
        /// <summary>
        /// Method: IMessageTerminator.SetPMSOperationNoInDB
        /// </summary>
        [StringValueAttribute("Unable to set PMS Operation number in database.")]
        UnableToSetPMSOperationNoInDB = 10015,
        /// <summary>
        /// Reservation number is wrongly formatted.
        /// </summary>
        [StringValueAttribute("Reservation number invalid.")]
        ReservationNoInvalid = 10016,
        /// <summary>
        /// The given reservation number belongs to a room that is actually
        /// suspended.
        /// </summary>
        [StringValueAttribute("Reservation number has been suspended.")]
        ReservationNoSuspended = 10017,
        /// <summary>
        /// Cannot request duplicate key for a new reservation with unassigned room,
        /// key was not yet issued.
        /// </summary>
        [StringValueAttribute("Cannot request duplicate key for a new reservation with unassigned room, key was not yet assigned.")]
        UnassignDuplicateToNoneExistingReservation = 10018,
        /// <summary>
        /// Unassign key for the given door is not more available.
        /// </summary>
        [StringValueAttribute("No more unassigned keys available for this door.")]
        MaxUnassignReached = 10019,
        /// <summary>
        /// -No common rooms for share with user-.
        /// </summary>
        [StringValueAttribute("Shared with must belong an existing stay.")]
        SharedWithMustHaveExistingStay = 10020,
        /// <summary>
        /// Guest level not available to use in the door for the given reservation number
        /// </summary>
        [StringValueAttribute("Unable to find a free guest level in all target rooms.")]
        GuestLevelNotAvailableInAllRooms = 10021,
        /// <summary>
        /// ReservationNotFound in database.
        /// </summary>
        [StringValueAttribute("Reservation number not found.")]
        ReservationNotFound = 10022,
        /// <summary>
        /// Is not allowed to move to a room that has an existing stay, or room not in system
        /// </summary>
        [StringValueAttribute("Can not move to a room which has a different existing stay.")]
        RoomMoveMustHaveSameStay = 10023,
        /// <summary>
        /// Domain processor reports Nothing to do on lock.
        /// </summary>
        [StringValueAttribute("Request has no action to do.")]
        NoActionRequired = 10024,
        /// <summary>
        /// Reservation has expired
        /// </summary>
        [StringValueAttribute("Reservation has expired.")]
        ReservationHasExpired = 10025,
        /// <summary>
        /// Unable to change reservation info
        /// </summary>
        [StringValueAttribute("Unable to change reservation information.")]
        UnableToChangeReservationInfo = 10026,
        /// <summary>
        /// Key not found in system
        /// </summary>
        [StringValueAttribute("Unable to change reservation key information.")]
        UnableToChangeReservationKeyInfo = 10027,

        /// <summary>
        /// Messenger did not respond time-out
        /// </summary>
        [StringValueAttribute("Messenger did not respond to request, request has timed out.")]
        RequestTimeoutNoResponse = 10028,

        /// <summary>
        /// When the room number is null or empty, indicates that it was
        /// not set.
        /// </summary>
        [StringValueAttribute("Room name is not set.")]
        RoomNameNotSet = 100029,

        /// <summary>
        /// When a reservation number is not found anywhere
        /// </summary>
        [StringValueAttribute("Unable to complete reservation.")]
        UnableToCompleteReservation = 100030,

        /// <summary>
        /// Triggered when the authenticate is not recognized.
        /// </summary>
        [StringValueAttribute("AuthHeader is not recognized or is missing.")]
        AuthHeaderNotRecognized = 100031,

        /// <summary>
        /// Suites can not be share-with.
        /// </summary>
        [StringValueAttribute("Suites cannot be share-with.")]
        NoSharewithForSuites = 100032,

        /// <summary>
        /// When the reservation is checked out.
        /// </summary>
        [StringValueAttribute("Reservation is checked out.")]
        ReservationCheckedOut = 100033,

        /// <summary>
        /// When the room to be added has a different existing stay.
        /// </summary>
        [StringValueAttribute("Can not add a room which has a different existing stay.")]
        RoomMustHaveSameStay = 10034,
        /// <summary>
        /// When the room type is 'Restricted Area' or 'Amenity'
        /// </summary>
        [StringValueAttribute("Can not create key for room types: 'Amenity', 'Staff Common Area', 'Restricted Area' 'Suite Common Door.")]
        CannotCreateKeyForThisRoomType = 10035,
        /// <summary>
        /// If the key instance can not be found in the VersaLok database.
        /// </summary>
        [StringValueAttribute("Can not find reservation key; please request a new key.")]
        KeyInstanceNotFound = 10036,
        /// <summary>
        /// Authentication credentials provided not valid.
        /// </summary>
        [StringValueAttribute("Authentication error. Please specify a valid username and password")]
        UserCredentialsNotValid = 10037,
        #endregion

        #region UIF and other VersaLok Faults
        /// <summary>
        /// Not in use currently.
        /// </summary>
        [StringValueAttribute("Invalid Request Info.")]
        InvalidVIPRequestInfo = 10301,

        /// <summary>
        /// Notification triggered when the User interface can not send a request message to lock
        /// </summary>
        [StringValueAttribute("Unable to Send Message to lock")]
        UnableToSendMessageToLock = 10302,
        /// <summary>
        /// Notification triggered when the User interface knows for sure the lock is off line.
        /// </summary>
        [StringValueAttribute("Room OFF line.")]
        RoomOFFLine = 10303,
        /// <summary>
        /// IRS is not connected to the UIF. IRS has gone away
        /// </summary>
        [StringValueAttribute("Application not ready.")]
        IRSConnectionLost = 10304,

        #endregion

        #region SYMELOR Inset KMP Others
        /// <summary>
        /// Generic exception when the error is not a failure on the web service request.
        /// </summary>
        [StringValueAttribute("Generic exception message notifying a system error occured.")]
        SYMELORLodginInterfaceExceptionRaised = 10401,
        /// <summary>
        /// Insert SecuredKey is the only operation supported.
        /// </summary>
        [StringValueAttribute("Operation not supported.")]
        SYMELORLodgingInterfaceOperationNotSupported = 10402,

        #region Insert SecuredKey validation

        /// <summary>
        /// Only the ACS3600 and the ACS2200 is support for inserting secured key.
        /// </summary>
        [StringValueAttribute("This product line is not supported.")]
        SecuredKeyProductLineNotSupported = 10500,

        /// <summary>
        /// The Secured Key device UID is empty and is mandatory.
        /// </summary>
        [StringValueAttribute("The Key Device UID is empty.")]
        SecuredKeyDeviceUIDEmpty = 10501,

        /// <summary>
        /// The Key Device UID length is invalid.
        /// </summary>
        [StringValueAttribute("The Key Device UID length is invalid.")]
        SecuredKeyDeviceUIDLengthInvalid = 10502,

        /// <summary>
        /// The secured key UID cannot contain only zeros.
        /// </summary>
        [StringValueAttribute("The Key Device UID contains only zeros.")]
        SecuredKeyDeviceUIDZeroOnly = 10503,

        /// <summary>
        /// When one character in key is not a valid hex.
        /// </summary>
        [StringValueAttribute("The Key Device UID contains invalid hexadecimal value.")]
        InvalidHexValue = 10504,

        /// <summary>
        /// This error is triggered when the phone number is empty.
        /// </summary>
        [StringValueAttribute("The phone number cannot be empty.")]
        EmptyPhoneNumber = 10505,

        /// <summary>
        /// The cellular phone number entered needs to be minimum of ten characters.
        /// </summary>
        [StringValueAttribute("The phone number cannot smaller than ten (10) characters.")]
        PhoneNumberTooSmall = 10506,

        /// <summary>
        /// Unable to deliver the Digitial Key message to the Phone destination device.
        /// </summary>
        [StringValueAttribute("Unable to deliver Digitial key Message to Phone device.")]
        UnableToDeliverToPhone = 10507,

        #endregion

        #endregion

        #region Fault Strucutures

        /// <summary>
        /// Exception of this type and all null ref from operations.
        /// </summary>
        [StringValueAttribute("Exception Fault.")]
        ExceptionFault = 10998,
        /// <summary>
        /// Fault prototype not assigned.
        /// </summary>
        [StringValueAttribute("Fault is undefined.")]
        UndefinedFault = 10999,

        /// <summary>
        /// This is the highest value in the enum, 11000, but the mistyped ones from 100029 to
        /// 100033 are larger, so range checks such as "value &lt; NoFault" wrongly treat those five
        /// as outside the fault set.
        /// </summary>
        [StringValueAttribute("No faults")]
        NoFault = 11000,

        #endregion
    }
}
