/*
 * Lists result codes for encoder and key requests, each tied by a StringValue attribute to the
 * text shown for it. The integer value is the code itself, so a numeric code can be cast straight
 * to a member and its text read from the attribute. Codes fall into bands: 0 for success, 1 to 231
 * for the KMS codes, 400 to 430 for VIP, 500 to 504 for the lodging interface, 600 to 629 for
 * ATLAS, 701 for KDS, and 900000 plus 999997 to 999999 for generic outcomes. No two members share
 * a value, so each listed code maps to exactly one name.
 */
using System;
using System.Linq;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The underlying type is int, so casting any integer succeeds even when no member has that
    /// value. For example, (eDetailEncoderFaultReasons)162 gives EncoderNotResponding, while
    /// (eDetailEncoderFaultReasons)300 gives an unnamed value for which Enum.IsDefined returns
    /// false. A new member needs an unused value, because with a duplicate Enum.GetName may return
    /// either name.
    /// </summary>
    [Serializable]
    public enum eDetailEncoderFaultReasons
    {
        /// <summary>
        /// Success is 0, the default of the enum, so a field of this type that is never assigned
        /// reads as Success rather than as a failure.
        /// </summary>
        [Framework.Toolbox.StringValue("Transaction completed successfully")]
        Success = 0,

        /// <summary>
        /// 900000 and 999997 to 999999 sit far from every device band, so a range test such as
        /// value &gt;= 400 &amp;&amp; value &lt;= 430 for the VIP codes never takes them in.
        /// </summary>
        [Framework.Toolbox.StringValue("NA")]
        NotApplicable = 900000,

        // Encoder faults
        [Framework.Toolbox.StringValue("Transaction failed on encoder")]
        EncoderResponse = 999997,
        /// <summary>
        /// This text differs from EncoderResponse's only by the words "on encoder", so compare by
        /// value rather than by text.
        /// </summary>
        [Framework.Toolbox.StringValue("Transaction Failed")]
        GeneralSystemError = 999998,
        /// <summary>
        /// At 999999 this is the largest value in the enum, so it comes last whenever members are
        /// listed by value.
        /// </summary>
        [Framework.Toolbox.StringValue("Undefined")]
        Undefined = 999999,

        // KMS Fault codes
        [Framework.Toolbox.StringValue("NEW KEYS WERE MADE mm/dd/yy hh:mm AND WILL BE CANCELLED. MAKE NEW KEYS ANYWAY?")]
        ConfirmKeyCancel = 207,
        /// <summary>
        /// Parts of the text such as nnnn, yy and mm/dd/yy hh:mm are literal characters in the
        /// attribute and nothing here fills them in, so a caller that wants the real key number or
        /// time has to substitute it after reading the text.
        /// </summary>
        [Framework.Toolbox.StringValue("KEY # nnnn LV yy IS DUE FOR OR CHECKED OUT. MAKE DUPLICATE KEYS ANYWAY?")]
        ConfirmKeyDuplicate = 213,
        /// <summary>
        /// Like 207, 213 and 228, this text is worded as a yes-or-no question rather than as a
        /// final failure.
        /// </summary>
        [Framework.Toolbox.StringValue("ALL KEYS WILL EXPIRE mm/dd/yy hh:mm BEFORE CHECK-OUT TIME. CONTINUE ANYWAY?")]
        ConfirmExpireBeforeCheckout = 214,
        [Framework.Toolbox.StringValue("Maximum Duplicates made - 255 or Other Maxuimum, can't Make More Keys.")]
        MaxDuplicatesMadeReached = 216,
        [Framework.Toolbox.StringValue("KEY # nnnn, LV yy WAS MANUALLY CHECKED OUT mm/dd/yy hh:mm. CHECK BACK IN?")]
        ConfirmCheckBackIn = 228,
        /// <summary>
        /// Declaration order in this block does not follow the values: 207 to 228 come first, then
        /// 161 to 198, then 1. Enum.GetValues and Enum.GetNames return members sorted by value, so
        /// a list built from them starts 0, 1, 2, 25 rather than following this file.
        /// </summary>
        [Framework.Toolbox.StringValue("REQUESTED ENCODER IS NOT ONLINE OR DOES NOT EXIST. CHANGE ENCODER # AND RE-REQUEST.")]
        EncoderNotOnlineOrNotExist = 161,
        [Framework.Toolbox.StringValue("REQUESTED ENCODER IS NOT RESPONDING.  CHECK ENCODER OR  CHANGE ENCODER # AND RE-REQUEST.")]
        EncoderNotResponding = 162,
        [Framework.Toolbox.StringValue("STATION # xx IS NOT AN ENCODER. CHANGE ENCODER # AND RE-REQUEST.")]
        InvalidEncoderNumber = 163,
        [Framework.Toolbox.StringValue("STATION # xx HAS A BAD ROM. CONTACT NORRAVIO. CHANGE ENCODER # AND RE-REQUEST.")]
        EncoderMemoryError = 197,
        [Framework.Toolbox.StringValue("REQUESTED ENCODER IS BUSY WITH ANOTHER REQUEST. RETRY LATER OR CHANGE ENCODER # AND RE-REQUEST.")]
        EncoderBusy = 198,
        /// <summary>
        /// At 1 this is the lowest failure code. With Success at 0, the test value &gt; 0 picks out
        /// every failure in this band. It also takes in every other band, including VIP_Success at
        /// 401, so it cannot stand alone as a failure test.
        /// </summary>
        [Framework.Toolbox.StringValue("PMS INTERFACE REQUESTED UNAVAILABLE TRANSACTION NUMBER.")]
        TransactionTypeNotAvailable = 1,
        [Framework.Toolbox.StringValue("THE REQUESTED KEY LEVEL IS NOT RELEVANT FOR THIS TRANSACTION.")]
        TransactionNotSupportKeyLevel = 2,
        [Framework.Toolbox.StringValue("NORRAVIO ENI CORE AND TX SOFTWARE IS INCOMPATIBLE. CONTACT NORRAVIO.")]
        InternalSoftwareErrorCompatibility = 25,
        [Framework.Toolbox.StringValue("PMS INTERFACE REQUESTED AN INVALID TRANSACTION. CONTACT PMS COMPANY.")]
        TransactionTypeInvalid = 26,
        /// <summary>
        /// The text sets the lower bound: a password of two characters or fewer gives this code, so
        /// three is the shortest length allowed.
        /// </summary>
        [Framework.Toolbox.StringValue("PMS INTERFACE SENT PASSWORD LESS THAN THREE CHARACTERS. CONTACT PMS COMPANY.")]
        InsufficientPasswordLength = 27,
        [Framework.Toolbox.StringValue("YOUR NORRAVIO INTERFACE PASSWORD IS INVALID. MUST CHANGE TO PMS PASSWORD.")]
        PasswordInvalid = 30,
        [Framework.Toolbox.StringValue("YOU ARE NOT AUTHORIZED IN NORRAVIO TO DO THIS TRANSACTION. MUST FIRST BE GIVEN AUTHORIZATION.")]
        TransactionUnauthorized = 31,
        [Framework.Toolbox.StringValue("NORRAVIO MAIN COMPUTER IS MISSING REQUIRED DATA FILES. CONTACT NORRAVIO.")]
        InternalSoftwareErrorDataFiles = 32,
        [Framework.Toolbox.StringValue("REQUESTED KEY NUMBER  DOES NOT EXIST IN NORRAVIO DATABASE. CONTACT NORRAVIO TO ADD.")]
        TransactionKeyLevelNotAavailable = 39,
        [Framework.Toolbox.StringValue("NORRAVIO MAIN COMPUTER IS MISSING REQUIRED KEY FILES. CONTACT NORRAVIO.")]
        InternalSoftwareErrorKeyFiles = 45,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER IS ARCHIVING OR REPLACING FILES. MUST WAIT UNTIL DONE.")]
        InternalSoftwareBusyArchiving = 47,
        [Framework.Toolbox.StringValue("REQUESTED KEY NUMBER IS CURRENTLY BEING ACCESSED BY ANOTHER TERMINAL.")]
        TransactionKeyNumberNotAavailable = 50,
        [Framework.Toolbox.StringValue("KEY # nnnn, LV yy IS INCORRECTLY DESIGNATED AS FAILSAFE. CONTACT NORRAVIO.")]
        TransactionKeyNumberIncorrectFormat = 51,
        [Framework.Toolbox.StringValue("YOU ARE NOT AUTHORIZED IN NORRAVIO TO MAKE THE REQUESTED KEY")]
        TransactionUnauthorizedKey = 52,
        [Framework.Toolbox.StringValue("PMS INTERFACE MESSAGE FORMAT IS INCORRECT. CONTACT PMS COMPANY.")]
        InvalidTransactionRequest = 100,
        [Framework.Toolbox.StringValue("PMS INTERFACE USED AN INVALID PMS TERMINAL REQUEST #. CONTACT PMS COMPANY.")]
        InvalidPMSTerminalNumber = 101,
        /// <summary>
        /// Despite "key number" in the member name, the text states a rule on key level: it must be
        /// 1 to 4, so a level of 0 or 5 gives this code.
        /// </summary>
        [Framework.Toolbox.StringValue("THE KEY LEVEL MUST BE BETWEEN 1 AND 4. CHANGE AND RE-REQUEST.")]
        TransactionKeyNumberOutOfRange = 102,
        [Framework.Toolbox.StringValue("REQUESTED KEY CONTAINS INVALID CHARACTERS. RE-ENTER KEY NUMBER AND RE-REQUEST.")]
        TransactionKeyNumberNotNumeric = 103,
        [Framework.Toolbox.StringValue("KEY NUMBER CANNOT BE NULL. RE-ENTER KEY NUMBER AND RE-REQUEST.")]
        TransactionKeyNumberNULL = 104,
        [Framework.Toolbox.StringValue("PMS INTERFACE REQUESTED AN INVALID DATE. CONTACT PMS COMPANY.")]
        InvalidPMSRequestDate = 107,
        [Framework.Toolbox.StringValue("PMS INTERFACE REQUESTED AN INVALID TIME. CONTACT PMS COMPANY.")]
        InvalidPMSRequestTime = 108,
        /// <summary>
        /// The encoder station number must be 1 to 99. Station 0 or 100 gives this code, whereas an
        /// in-range station that is offline or not an encoder gives 161 or 163 instead.
        /// </summary>
        [Framework.Toolbox.StringValue("THE ENCODER STATION MUST BE BETWEEN 1 AND 99. CHANGE AND RE-REQUEST.")]
        TransactionEncoderNumberOutOfRange = 109,
        /// <summary>
        /// A request for zero keys gives this code, so one key is the smallest count accepted.
        /// </summary>
        [Framework.Toolbox.StringValue("YOU MUST REQUEST AT LEAST 1 KEY. CHANGE AND RE-REQUEST.")]
        TransactionKeyNumberOfKeysZERO = 110,
        [Framework.Toolbox.StringValue("INVALID PMS INTERFACE RESPONSE (21 OR 22). CONTACT PMS COMPANY.")]
        InvalidPMSResponse = 111,
        [Framework.Toolbox.StringValue("NORRAVIO INTERFACE COULD NOT ACCEPT ANOTHER REQUEST. RE-REQUEST IF DESIRED.")]
        UnableToProcessRequest = 112,
        [Framework.Toolbox.StringValue("PMS INTERFACE LOST YOUR REQUEST. RE-REQUEST IF DESIRED.")]
        UnableToProcessLostRequest = 113,
        [Framework.Toolbox.StringValue("NORRAVIO TIMED OUT WAITING FOR A CONTINUATION RESPONSE. RE-REQUEST IF DESIRED.")]
        TimeoutWaitingResponse = 114,
        [Framework.Toolbox.StringValue("NORRAVIO TIMED OUT YOUR REQUEST - GENERAL COMMUNICATIONS TIME OUT OCCURRED.")]
        TimeoutGeneralComError = 115,
        [Framework.Toolbox.StringValue("NO ALTERNATE ENCODER WAS SELECTED. REQUEST IS TERMINATED.")]
        InvalidEncoderReqTerminated = 116,
        /// <summary>
        /// Together with 116, this text ends the request outright, unlike 112 to 115, whose text
        /// invites a re-request.
        /// </summary>
        [Framework.Toolbox.StringValue("YOU DID NOT OVERRIDE ERROR. REQUEST IS TERMINATED.")]
        ErrorNotOverridenReqTerminated = 117,
        [Framework.Toolbox.StringValue("INCOMPATIBLE NORRAVIO AND PMS INTERFACE SOFTWARE. CONTACT NORRAVIO AND PMS COMPANY.")]
        IncompatiblePMSInterface = 118,
        [Framework.Toolbox.StringValue("REQUESTED KEY IS A BATCH KEY. USE NORRAVIO TERMINAL OR CONTACT NORRAVIO.")]
        TransactionKeyNotValid = 119,
        [Framework.Toolbox.StringValue("REQUESTED KEY AND LEVEL IS A FAILSAFE KEY. USE NORRAVIO TERMINAL OR CONTACT NORRAVIO.")]
        TransactionKeyAndLevelNotValid = 120,
        [Framework.Toolbox.StringValue("NORRAVIO LOST YOUR REQUEST. RE-REQUEST IF DESIRED.")]
        TransactionRequestWasLost = 121,
        [Framework.Toolbox.StringValue("PMS SENT PFC 22 OR 21 WHEN NORRAVIO DID NOT EXPECT EITHER. CONTACT PMS COMPANY.")]
        InvalidTransactionTypeReceived = 122,
        [Framework.Toolbox.StringValue("NORRAVIO SENT STANDARD GRC BUT PMS INDICATED INVALID GRC CODE. CONTACT PMS COMPANY.")]
        InvalidGRCCode = 123,
        /// <summary>
        /// Only a pass option above 1 is named as invalid, so the text allows options 0 and 1.
        /// </summary>
        [Framework.Toolbox.StringValue("PMS INTERFACE USED AN INVALID PASS OPTION > 1. CONTACT PMS COMPANY.")]
        InvalidPassOption = 124,
        /// <summary>
        /// Pass numbers 0 and anything above 12 are rejected, leaving 1 to 12 as the valid range.
        /// For example, pass 13 gives this code and pass 12 does not.
        /// </summary>
        [Framework.Toolbox.StringValue("PMS INTERFACE USED AN INVALID PASS # = 0 or > 12. CONTACT PMS COMPANY.")]
        InvalidPassNumber = 125,
        [Framework.Toolbox.StringValue("PMS INTERFACE USED AN INVALID # OF SECONDS. CONTACT PMS COMPANY.")]
        InvalidNumberOfSeconds = 126,
        [Framework.Toolbox.StringValue("PMS INTERFACE USED INCORRECT DESTINATION STATION #. CONTACT PMS COMPANY.")]
        InvalidDestinationTerminalNumber = 127,
        [Framework.Toolbox.StringValue("PMS INTERFACE USED NON-NUMERIC CHARACTERS FOR NUMERIC FIELD. CONTACT PMS COMPANY.")]
        InvalidNumericField = 128,
        [Framework.Toolbox.StringValue("NORRAVIO ERROR NOT HANDLED PROPERLY. CONTACT NORRAVIO.")]
        SystemErrorFailed = 132,
        [Framework.Toolbox.StringValue("TIMED OUT WAITING FOR ENI BUFFER TO PMS INTERFACE.")]
        InternalMemoryTimeoutError = 133,
        [Framework.Toolbox.StringValue("TIMED OUT WAITING FOR NORRAVIO COMPUTER TO ACCEPT REQUEST.")]
        InternalSyncTimeoutError = 134,
        [Framework.Toolbox.StringValue("LOCK mmmmm FOR KEY # nnnn, LV yy IS INACCESSIBLE. RESTORE ACCESS (TX 57) FIRST.")]
        TransactionLockKeyInaccessible = 148,
        /// <summary>
        /// 148 reports a lock that is inaccessible for the key, whereas 149 reports the key itself.
        /// Each text names a different transaction to run before retrying.
        /// </summary>
        [Framework.Toolbox.StringValue("KEY # nnnn, LV yy IS INACCESSIBLE. MUST RESTORE ACCESS FIRST (TX 25).")]
        TransactionKeyInaccessible = 149,
        [Framework.Toolbox.StringValue("ORIGINAL REQUEST WAS ABORTED PER ABORT MESSAGE.")]
        RequestWasAborted = 189,
        [Framework.Toolbox.StringValue("REQUESTED ENCODER TIMED OUT WAITING FOR KEY TO BE INSERTED. RETRY IF DESIRED.")]
        TimeoutWaitingKey = 190,
        /// <summary>
        /// Codes 190 to 194 and 199 describe the encoder and the physical key while writing, as
        /// opposed to the request checks from 100 to 128.
        /// </summary>
        [Framework.Toolbox.StringValue("REQUESTED ENCODER HAS A JAMMED KEY INSIDE. PRESS RUN MOTOR SWITCH FIRST.")]
        KeyJammed = 192,
        [Framework.Toolbox.StringValue("KEY WAS REJECTED. KEY MUST BE FACE UP AND POINTING IN. RETRY IF DESIRED.")]
        KeyNotFaceUp = 193,
        [Framework.Toolbox.StringValue("KEY WAS REJECTED AND MAY BE DAMAGED. USE A DIFFERENT KEY AND RETRY IF DESIRED.")]
        KeyMaybeDamaged = 194,
        [Framework.Toolbox.StringValue("ENCODER DID NOT RESPOND. CHECK IT FOR PROBLEMS. RETRY IF DESIRED.")]
        EncoderNoResponse = 199,
        [Framework.Toolbox.StringValue("NO PRE-REG KEY EXISTS FOR REQUESTED KEY NUMBER. TRY ANOTHER KEY OR MAKE NEW KEYS.")]
        KeyNotPreRegistered = 200,
        [Framework.Toolbox.StringValue("Checkout Date and Time Entered (Less than) System Date and Time.")]
        CheckoutDateLessThanSystemDate = 211,
        /// <summary>
        /// One string carries both wordings, for when key expiration is and is not a request screen
        /// field. The attribute cannot choose between them, so anything that shows this text shows
        /// both.
        /// </summary>
        [Framework.Toolbox.StringValue("IF KEY EXPIRATION IS NOT A KEY REQUEST SCREEN FIELD: KEY EXPIRATION mm/dd/yy CANNOT BE 9 YEARS FROM NOW. CONTACT PMS COMPANY. OTHERWISE KEY EXPIRATION IS A KEY REQUEST SCREEN FIELD: KEY EXPIRATION mm/dd/yy CANNOT BE 9 YEARS FROM NOW. CHANGE EXPIRATION.")]
        KeyExpirationInFuture = 219,
        /// <summary>
        /// Like 219, this text holds both wordings in one string, here for an expiration that has
        /// already passed rather than one too far ahead.
        /// </summary>
        [Framework.Toolbox.StringValue("IF KEY EXPIRATION IS NOT A KEY REQUEST SCREEN FIELD: KEY EXPIRATION mm/dd/yy SHIFT hh:mm HAS ALREADY PASSED. CONTACT PMS COMPANY. OTHERWISE KEY EXPIRATION IS A KEY REQUEST SCREEN FILED: KEY EXPIRATION mm/dd/yy SHIFT hh:mm HAS ALREADY PASSED. CHANGE EXPIRATION.")]
        KeyExpirationInPast = 220,
        [Framework.Toolbox.StringValue("PASS # yy MUST BE SELECTED. CONTACT PMS COMPANY OR ENTER #.")]
        MustProvidePassLevelNo = 221,
        [Framework.Toolbox.StringValue("PASS # yy IS NOT A VALID PASS #. CONTACT PMS COMPANY OR ENTER #.")]
        PassNumberIsInvalid = 222,
        [Framework.Toolbox.StringValue("NEW KEYS WERE RECENTLY MADE mm/dd/yy hh:mm SO A NEW SEQUENCE CANNOT BE MADE YET.")]
        UnableToCreateKeyNewSequenceRequired = 227,
        /// <summary>
        /// At 231 this is the highest code in the KMS fault block.
        /// </summary>
        [Framework.Toolbox.StringValue("USE NORRAVIO AND VERIFY GUESTS KEY BEFORE CONTINUING.")]
        UnableToProcessVerifyGuestKey = 231,

        // KMS Error codes
        [Framework.Toolbox.StringValue("NORRAVIO MAIN COMPUTER IS NOT POLLING ENI.")]
        InternalPollingError = 159,
        /// <summary>
        /// Values in this block interleave with those of the fault block: 159 and 160 sit just
        /// below 161, and 164 to 188 fill the gaps between 163 and 189. A range test therefore
        /// cannot tell the two blocks apart; only the member can.
        /// </summary>
        [Framework.Toolbox.StringValue("NORRAVIO ENI OR MAIN COMPUTER IS NOT ONLINE.")]
        InternalOnlineError = 160,
        [Framework.Toolbox.StringValue("NORRAVIO KEY DATA FILES ARE CORRUPT. CONTACT NORRAVIO.")]
        InternalKeyDataFilesCorrupted = 164,
        [Framework.Toolbox.StringValue("NORRAVIO MAIN COMPUTER STATION ERROR RESPONSE. NOTIFY NORRAVIO.")]
        InternalSystemResponseError = 165,
        [Framework.Toolbox.StringValue("NORRAVIO INTERFACE IS BUSY SIGNING ON. RETRY LATER.")]
        InternalSystemStartupBusy = 166,
        [Framework.Toolbox.StringValue("NORRAVIO INTERFACE IS BUSY CLEARING REQUESTS DUE TO UNLINK. RE-REQUEST IF DESIRED.")]
        InternalSystemBusyClearing = 168,
        [Framework.Toolbox.StringValue("NORRAVIO MAIN COMPUTER CALLED INVALID PROGRAM ROUTING. NOTIFY NORRAVIO.")]
        InternalSystemExecError = 170,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER COULD NOT ACCEPT ANOTHER REQUEST. RE-REQUEST IF DESIRED.")]
        InternalSystemErrorUnableToProcessRequests = 171,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER DRIVE ACCESS PROBLEM. NOTIFY NORRAVIO.")]
        InternalSystemErrorDriveAccessProblem = 173,
        [Framework.Toolbox.StringValue("NORRAVIO SYSTEM CAUSED TIME OUT ON YOUR RE-REQUEST. RE-REQUEST IF DESIRED.")]
        InternalSystemErrorTimeoutToProcessRequests = 175,
        [Framework.Toolbox.StringValue("NORRAVIO TX FILE DELETION PROBLEM. NOTIFY NORRAVIO.")]
        InternalSystemErrorFileDeletion = 176,
        [Framework.Toolbox.StringValue("NORRAVIO TX FILE IS CORRUPT. NOTIFY NORRAVIO.")]
        InternalSystemErrorFileCorrupted = 177,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER RAM SPACE PROBLEM. RE-REQUEST IF DESIRED.")]
        InternalSystemErrorMemoryProblem = 180,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER CLOCK HARDWARE PROBLEM. NOTIFY NORRAVIO.")]
        InternalSystemErrorClockProblem = 181,
        [Framework.Toolbox.StringValue("NORRAVIO CALCULATION OVERFLOW. NOTIFY NORRAVIO.")]
        InternalSystemErrorOverflowProblem = 182,
        [Framework.Toolbox.StringValue("NORRAVIO SYSTEM HAS READ BEYOND END OF FILE PROBLEM. CONTACT NORRAVIO.")]
        InternalSystemFilePointerProblem = 183,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER OUT OF DISK SPACE. NOTIFY NORRAVIO.")]
        InternalSystemOutOfDiskSpaceProblem = 184,
        [Framework.Toolbox.StringValue("NORRAVIO COMPUTER FILE WRITE ERROR. NOTIFY NORRAVIO.")]
        InternalSystemFileWriteProblem = 185,
        [Framework.Toolbox.StringValue("NORRAVIO SYSTEM HAS A FILE NOT FOUND PROBLEM. CONTACT NORRAVIO.")]
        InternalSystemFileNotFoundProblem = 187,
        [Framework.Toolbox.StringValue("NORRAVIO CANNOT OPEN A FILE. NOTIFY NORRAVIO.")]
        InternalSystemFileNotReadableProblem = 188,

        // VIP Fault codes
        VIP_None = 400,
        /// <summary>
        /// VIP_None, declared just above, carries no StringValue attribute, so a text lookup finds
        /// nothing for it. VIP_Success is 401 rather than 0, so success in this band is not the
        /// enum default and fails a test of value == Success.
        /// </summary>
        [Framework.Toolbox.StringValue("Request command completed successfully.")]
        VIP_Success = 401,
        [Framework.Toolbox.StringValue("Unable to create log file. This might be related to security issues with Windows. " +
                                        "Make sure SYMELOR services have administrative rights.")]
        VIP_CREATE_LOGFILE_FAILED = 402,
        [Framework.Toolbox.StringValue("Invalid command or requested operation not supported.")]
        VIP_INVALID_COMMAND = 403,
        [Framework.Toolbox.StringValue("Encoder is not plugged or not configured correctly. If the " +
                                        "problem persists try re-installing the encoder driver and SYMELOR service.")]
        VIP_INITIALIZATION_FAILED = 404,
        [Framework.Toolbox.StringValue("Encoder is not reporting status - verify encoder version.")]
        VIP_REQUEST_STATUS_FAILED = 405,
        [Framework.Toolbox.StringValue("Error writing on Key - the key may be damaged, wrong format or made by a non SYMELOR publisher.")]
        VIP_WRITE_ERROR = 406,
        /// <summary>
        /// 407 and 410 carry the same text, so the text alone cannot show whether a write or a read
        /// timed out; keep the value to tell them apart.
        /// </summary>
        [Framework.Toolbox.StringValue("Key was not recognized or not present infront of reader/encer.")]
        VIP_WRITE_TIMEOUT = 407,
        [Framework.Toolbox.StringValue("Error reading from Key - may be damaged, wrong format or made by a non SYMELOR publisher.")]
        VIP_READ_ERROR = 408,
        [Framework.Toolbox.StringValue("Card authentication failed - Access Sector keys not the same as provided.")]
        VIP_CARD_AUTH_FAILED = 409,
        [Framework.Toolbox.StringValue("Key was not recognized or not present infront of reader/encer.")]
        VIP_READ_TIMEOUT = 410,
        [Framework.Toolbox.StringValue("Key was not recognized  - possibly other non supported key format.")]
        VIP_UNKNOWN_CARD_FORMAT = 411,
        [Framework.Toolbox.StringValue("Key does not have that sector number.")]
        VIP_INVALID_SECTOR = 412,
        /// <summary>
        /// This text differs from 408 and 411: here the key was read but holds no format, and the
        /// text suggests encoding it first.
        /// </summary>
        [Framework.Toolbox.StringValue("Key is not formated. Try encoding the key.")]
        VIP_CARD_NOT_FORMATED = 413,
        [Framework.Toolbox.StringValue("Connection error on USB. Verify cable.")]
        VIP_ENCODER_FAILURE = 414,
        [Framework.Toolbox.StringValue("On initial connection - failure to establish connection. Verify cable.")]
        VIP_ENCODER_CONNECT_FAILED = 415,
        [Framework.Toolbox.StringValue("On disconnect - failure to disconnect. Verify cable.")]
        VIP_ENCODER_DISCONNECT_FAILED = 416,
        [Framework.Toolbox.StringValue("The Key was not created by SYMELOR.")]
        VIP_NOT_NORRAVIO_PUBLISHER = 417,
        [Framework.Toolbox.StringValue("Encoder status notifying there is no key to be read or encoded on.")]
        VIP_NO_CARD_PRESENT = 418,
        /// <summary>
        /// 418 and 419 cover the two ends of key presence, no key and more than one key, which
        /// makes them distinct from the timeouts at 407 and 410.
        /// </summary>
        [Framework.Toolbox.StringValue("More than one key was presented to the reader/encoder.")]
        VIP_TOO_MUCH_CARDS = 419,
        [Framework.Toolbox.StringValue("The Key is full.")]
        VIP_NO_FREE_SECTORS = 420,
        [Framework.Toolbox.StringValue("Could not find any information to identify the key.")]
        VIP_NO_TAGS_FOUND = 421,
        /// <summary>
        /// The text names the remedy: send the same request again with its Overwrite flag set to
        /// true. This makes the code a prompt for a second request rather than a hard failure.
        /// </summary>
        [Framework.Toolbox.StringValue("Key is not blank. Need to send request with Overwrite flag set to true.")]
        VIP_RequestConfirmationToOverwriteKey = 422,
        [Framework.Toolbox.StringValue("Unable to access event viewer for writing. This might be related to " +
                                        "security issues with Windows. Make sure SYMELOR services have administrative rights.")]
        VIP_FatalErrorWithEViewer = 423,
        [Framework.Toolbox.StringValue("Some configuration data was not set.")]
        VIP_DataNotFound = 424,
        [Framework.Toolbox.StringValue("The selected encoder is busy.")]
        VIP_EncoderBusy = 425,
        [Framework.Toolbox.StringValue("Generic exception message notifying a system error occured.")]
        VIP_Failed = 426,
        /// <summary>
        /// 427 to 429 drop the VIP_ prefix yet sit inside the 400 band, so grouping by name prefix
        /// misses them while grouping by value range keeps them.
        /// </summary>
        [Framework.Toolbox.StringValue("The VIP Number format is incorrect.")]
        IncorrectVIPNumberFormat = 427,
        [Framework.Toolbox.StringValue("he system could not build the VIP Number..")]
        VIPNumberFailedToBuild = 428,
        /// <summary>
        /// 426, 429, 504 and 600 all carry this same generic text, so only the value shows which
        /// band raised it.
        /// </summary>
        [Framework.Toolbox.StringValue("Generic exception message notifying a system error occured.")]
        VIPExceptionRaised = 429,
        [Framework.Toolbox.StringValue("There is an error in the configuration of the key sectors.")]
        VIP_EROR_KeyConfigData = 430,


        //SYMELOR Lodging Interface
        [Framework.Toolbox.StringValue("Operation not supported.")]
        OperationNotSupported = 500,
        /// <summary>
        /// This band runs from 500 to 504. OperationNotSupported at 500 has no band prefix in its
        /// name, so only its value places it here.
        /// </summary>
        [Framework.Toolbox.StringValue("Internal Translation Error")]
        SYMELORLodgingInterfaceTranslationError = 501,
        [Framework.Toolbox.StringValue("Web Service credentials missing or wrong values.")]
        SYMELORLodgingInterfaceWSURLError = 502,
        /// <summary>
        /// 502 and 503 share this text, so the text alone cannot show whether the URL or the
        /// credentials were at fault.
        /// </summary>
        [Framework.Toolbox.StringValue("Web Service credentials missing or wrong values.")]
        SYMELORLodgingInterfaceCredentialError = 503,
        [Framework.Toolbox.StringValue("Generic exception message notifying a system error occured.")]
        SYMELORLodgingInterfaceExceptionRaised = 504,

        //ATLAS Errors

        [Framework.Toolbox.StringValue("Generic exception message notifying a system error occured.")]
        ATLASExceptionRaised = 600,
        /// <summary>
        /// This band runs from 600 to 629. Both 600, the generic text, and 616, an unexpected
        /// failure, are catch-alls, while the other codes each name a specific check.
        /// </summary>
        [Framework.Toolbox.StringValue("Illegal command received.")]
        ATLASIllegalCmdRcv = 601,
        [Framework.Toolbox.StringValue("Illegal field.")]
        ATLASIllegalField = 602,
        [Framework.Toolbox.StringValue("Encoder error.")]
        ATLASEncoderError = 603,
        [Framework.Toolbox.StringValue("Reader error.")]
        ATLASReaderError = 604,
        [Framework.Toolbox.StringValue("Insufficient data.")]
        ATLASInsufficientData = 605,
        [Framework.Toolbox.StringValue("Too much data.")]
        ATLASTooMuchData = 606,
        [Framework.Toolbox.StringValue("Invalid room number.")]
        ATLASInvalidRoomNo = 607,
        [Framework.Toolbox.StringValue("Invalid authorization.")]
        ATLASInvalidAuthorization = 608,
        [Framework.Toolbox.StringValue("Card not inserted")]
        ATLASCardNotInserted = 609,
        [Framework.Toolbox.StringValue("Check-in date out of range.")]
        ATLASCheckInOutOfRange = 610,
        /// <summary>
        /// Together with 612, this sets the date order that is checked: creation date, then
        /// check-in, then check-out. For example, a check-in after the check-out gives 611, and a
        /// check-in before the creation date gives 612.
        /// </summary>
        [Framework.Toolbox.StringValue("Check-in date larger than Check-out.")]
        ATLASCheckInLargerCheckOut = 611,
        [Framework.Toolbox.StringValue("Check-in date smaller than Creation date.")]
        ATLASCheckInSmallerCreation = 612,
        [Framework.Toolbox.StringValue("No inner door selected.")]
        ATLASNoInnerDoorsSelected = 613,
        [Framework.Toolbox.StringValue("Invalid expiry date.")]
        ATLASInvalidExpiry = 614,
        [Framework.Toolbox.StringValue("Not a guest key device.")]
        ATLASNotGuestCard = 615,
        [Framework.Toolbox.StringValue("Unexpected failure.")]
        ATLASFailed = 616,
        [Framework.Toolbox.StringValue("Higher authorization needed.")]
        ATLASHigherAuthorizarionNeeded = 617,
        [Framework.Toolbox.StringValue("Room number out of range.")]
        ATLASRoomNoOutOfRange = 618,
        [Framework.Toolbox.StringValue("Disabled functionality.")]
        ATLASDisabledFunction = 619,
        /// <summary>
        /// 620 to 623 concern the device itself rather than the key data, unlike the field and date
        /// checks from 602 to 618.
        /// </summary>
        [Framework.Toolbox.StringValue("Invalid device address.")]
        ATLASInvalidDeviceAddress = 620,
        [Framework.Toolbox.StringValue("Device busy.")]
        ATLASDeviceBusy = 621,
        [Framework.Toolbox.StringValue("Device inactive.")]
        ATLASDeviceInactive = 622,
        [Framework.Toolbox.StringValue("Communication failure.")]
        ATLASCommFailure = 623,
        [Framework.Toolbox.StringValue("Decoding error.")]
        ATLASDecodingError = 624,
        [Framework.Toolbox.StringValue("Key device not supported.")]
        ATLASCardNotSupported = 625,
        [Framework.Toolbox.StringValue("Invalid creation date.")]
        ATLASInvalidCreation = 626,
        [Framework.Toolbox.StringValue("Invalid Check-in date.")]
        ATLASInvalidCheckIn = 627,
        /// <summary>
        /// 628 rejects a coercivity value that is not valid at all, whereas 629 rejects a valid one
        /// that is not supported.
        /// </summary>
        [Framework.Toolbox.StringValue("Invalid keycard coercivity.")]
        ATLASInvalidCoercivity = 628,
        [Framework.Toolbox.StringValue("Keycard coercivity not supported.")]
        ATLASUnsupportedCoercivity = 629,
        /// <summary>
        /// 701 stands alone in its band, so casting 700 or 702 gives an unnamed value.
        /// </summary>
        [Framework.Toolbox.StringValue("Key Delivery Service Failed.")]
        KDSFail = 701,
    }
}
