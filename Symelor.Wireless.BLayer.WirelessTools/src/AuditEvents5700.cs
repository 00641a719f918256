#pragma warning disable 1591
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region 5700 events
    /// <summary>
    /// Lock audit event codes. Each StringValue is the display key for its event. Numeric values
    /// matter: implicit members count up from the previous member, so inserting, removing or
    /// reordering a member shifts every code after it until the next explicit value.
    /// </summary>
    public enum AuditEvents5700
    {
        /// <summary>
        /// Implicit numbering from 0 runs through AUDIT_WIRELESS_EMERGENCY_NOT_SUPPORTED, which
        /// gets 109. The value 110 has no member.
        /// </summary>
        [StringValue("AuditEvents5700.BATTERY_CONNECTED")]
        BATTERY_CONNECTED = 0,
        [StringValue("AuditEvents5700.KEY_OVERRIDE_DETECTED")]
        KEY_OVERRIDE_DETECTED,
        [StringValue("AuditEvents5700.HARD_RESET")]
        HARD_RESET,
        [StringValue("AuditEvents5700.FAILED_ATTEMPT_PENALTY")]
        FAILED_ATTEMPT_PENALTY,
        [StringValue("AuditEvents5700.DEADBOLT_PROJECTED")]
        DEADBOLT_PROJECTED,
        [StringValue("AuditEvents5700.DEADBOLT_REMOVED")]
        DEADBOLT_REMOVED,
        [StringValue("AuditEvents5700.LOW_VOLTAGE_SHUTDOWN")]
        LOW_VOLTAGE_SHUTDOWN,
        [StringValue("AuditEvents5700.START_LOW_BATTERY_WARNING")]
        START_LOW_BATTERY_WARNING,
        [StringValue("AuditEvents5700.CLOCK_POWER_FAILURE")]
        CLOCK_POWER_FAILURE,
        [StringValue("AuditEvents5700.PROX_DEVICE_ERROR")]
        PROX_DEVICE_ERROR,
        [StringValue("AuditEvents5700.AUTOMATIC_PASSAGE_MODE_START")]
        AUTOMATIC_PASSAGE_MODE_START,
        [StringValue("AuditEvents5700.AUTOMATIC_PASSAGE_MODE_END")]
        AUTOMATIC_PASSAGE_MODE_END,
        [StringValue("AuditEvents5700.ENABLE_REMOTE_UNLOCK")]
        ENABLE_REMOTE_UNLOCK,
        [StringValue("AuditEvents5700.DISABLE_REMOTE_UNLOCK")]
        DISABLE_REMOTE_UNLOCK,
        [StringValue("AuditEvents5700.PRIVACY_ENABLED")]
        PRIVACY_ENABLED,
        [StringValue("AuditEvents5700.PRIVACY_DISABLED")]
        PRIVACY_DISABLED,
        [StringValue("AuditEvents5700.REMOTE_UNLOCK")]
        REMOTE_UNLOCK,
        [StringValue("AuditEvents5700.CLOCK_DEVICE_ERROR")]
        CLOCK_DEVICE_ERROR,
        [StringValue("AuditEvents5700.INVALID_PIN")]
        INVALID_PIN,
        [StringValue("AuditEvents5700.INVALID_CARD")]
        INVALID_CARD,
        [StringValue("AuditEvents5700.DST_START")]
        DST_START,
        [StringValue("AuditEvents5700.DST_END")]
        DST_END,
        [StringValue("AuditEvents5700.HOLIDAY_START")]
        HOLIDAY_START,
        [StringValue("AuditEvents5700.HOLIDAY_END")]
        HOLIDAY_END,
        [StringValue("AuditEvents5700.TIMED_PASSAGE_MODE_END")]
        TIMED_PASSAGE_MODE_END,
        [StringValue("AuditEvents5700.OPEN_PIN_ONLY")]
        OPEN_PIN_ONLY,
        [StringValue("AuditEvents5700.OPEN_PROX_ONLY")]
        OPEN_PROX_ONLY,
        [StringValue("AuditEvents5700.OPEN_PIN_AND_PROX")]
        OPEN_PIN_AND_PROX,
        [StringValue("AuditEvents5700.LOCKED_BY_USER")]
        LOCKED_BY_USER,
        [StringValue("AuditEvents5700.ACCESS_OUT_OF_SCHEDULE")]
        ACCESS_OUT_OF_SCHEDULE,
        [StringValue("AuditEvents5700.START_MANUAL_PROGRAMMING_MODE")]
        START_MANUAL_PROGRAMMING_MODE,
        [StringValue("AuditEvents5700.END_MANUAL_PROGRAMMING_MODE")]
        END_MANUAL_PROGRAMMING_MODE,
        [StringValue("AuditEvents5700.START_COMMUNICATIONS")]
        START_COMMUNICATIONS,
        [StringValue("AuditEvents5700.END_COMMUNICATIONS")]
        END_COMMUNICATIONS,
        [StringValue("AuditEvents5700.AUDIT_DOWNLOAD")]
        AUDIT_DOWNLOAD,
        [StringValue("AuditEvents5700.SET_DATE")]
        SET_DATE,
        [StringValue("AuditEvents5700.SET_TIME")]
        SET_TIME,
        [StringValue("AuditEvents5700.ENABLE_ACCESS_USER")]
        ENABLE_ACCESS_USER,
        [StringValue("AuditEvents5700.DISABLE_ACCESS_USER")]
        DISABLE_ACCESS_USER,
        [StringValue("AuditEvents5700.ENABLE_MUNIT_USER")]
        ENABLE_MUNIT_USER,
        [StringValue("AuditEvents5700.DISABLE_MUNIT_USER")]
        DISABLE_MUNIT_USER,
        [StringValue("AuditEvents5700.ENABLE_SERVICE_USER")]
        ENABLE_SERVICE_USER,
        [StringValue("AuditEvents5700.DISABLE_SERVICE_USER")]
        DISABLE_SERVICE_USER,
        [StringValue("AuditEvents5700.ENABLE_GUEST")]
        ENABLE_GUEST,
        [StringValue("AuditEvents5700.DISABLE_GUEST")]
        DISABLE_GUEST,
        [StringValue("AuditEvents5700.ENABLE_ALL_USERS")]
        ENABLE_ALL_USERS,
        [StringValue("AuditEvents5700.DISABLE_ALL_USERS")]
        DISABLE_ALL_USERS,
        [StringValue("AuditEvents5700.DELETE_ALL_USERS")]
        DELETE_ALL_USERS,
        [StringValue("AuditEvents5700.ENABLE_MANUAL_PASSAGE_MODE")]
        ENABLE_MANUAL_PASSAGE_MODE,
        [StringValue("AuditEvents5700.DISABLE_PASSAGE_MODE")]
        DISABLE_PASSAGE_MODE,
        [StringValue("AuditEvents5700.ENABLE_LOCKOUT_MODE")]
        ENABLE_LOCKOUT_MODE,
        [StringValue("AuditEvents5700.DISABLE_LOCKOUT_MODE")]
        DISABLE_LOCKOUT_MODE,
        [StringValue("AuditEvents5700.SET_UNLOCK_TIME")]
        SET_UNLOCK_TIME,
        [StringValue("AuditEvents5700.SET_TAMPER_LIMIT")]
        SET_TAMPER_LIMIT,
        [StringValue("AuditEvents5700.SET_TAMPER_PENALTY")]
        SET_TAMPER_PENALTY,
        [StringValue("AuditEvents5700.RESET_DEFAULTS")]
        RESET_DEFAULTS,
        [StringValue("AuditEvents5700.MANUAL_DIAGNOSTIC")]
        MANUAL_DIAGNOSTIC,
        [StringValue("AuditEvents5700.SET_BUZZER_VOLUME")]
        SET_BUZZER_VOLUME,
        [StringValue("AuditEvents5700.SET_PASSAGE_MODE_DURATION")]
        SET_PASSAGE_MODE_DURATION,
        [StringValue("AuditEvents5700.MASTER_COMBO_CHANGE")]
        MASTER_COMBO_CHANGE,
        [StringValue("AuditEvents5700.ENABLE_MANAGER")]
        ENABLE_MANAGER,
        [StringValue("AuditEvents5700.DISABLE_MANAGER")]
        DISABLE_MANAGER,
        [StringValue("AuditEvents5700.THUMBTURN_PRESENT")]
        THUMBTURN_PRESENT,
        [StringValue("AuditEvents5700.THUMBTURN_NOT_PRESENT")]
        THUMBTURN_NOT_PRESENT,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_ENTRY_LOCK")]
        LOCK_FUNCTION_BHMA_ENTRY_LOCK,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_FRONT_DOOR_LOCK")]
        LOCK_FUNCTION_BHMA_FRONT_DOOR_LOCK,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_APARTMENT_CORRIDOR_LOCK")]
        LOCK_FUNCTION_BHMA_APARTMENT_CORRIDOR_LOCK,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_PRIVACY_LOCK")]
        LOCK_FUNCTION_BHMA_PRIVACY_LOCK,
        [StringValue("AuditEvents5700.BOOTLOADER_ENTRY")]
        BOOTLOADER_ENTRY,
        [StringValue("AuditEvents5700.PRIVILEDGED_USER_PASSAGE_MODE")]
        PRIVILEDGED_USER_PASSAGE_MODE,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_WITH_KEY_OVERRIDE")]
        LATCH_HOLDBACK_WITH_KEY_OVERRIDE,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_END_WITH_KEY_OVERRIDE")]
        LATCH_HOLDBACK_END_WITH_KEY_OVERRIDE,
        [StringValue("AuditEvents5700.SWINGBOLT_MOVEMENT_WITH_KEY_OVERRIDE")]
        SWINGBOLT_MOVEMENT_WITH_KEY_OVERRIDE,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_ENGAGED_DISENGAGED_TIMEOUT")]
        LATCH_HOLDBACK_ENGAGED_DISENGAGED_TIMEOUT,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_ENGAGED")]
        LATCH_HOLDBACK_ENGAGED,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_DISENGAGED")]
        LATCH_HOLDBACK_DISENGAGED,
        [StringValue("AuditEvents5700.SWINGBOLT_ENGAGE_RETRACT_TIMEOUT")]
        SWINGBOLT_ENGAGE_RETRACT_TIMEOUT,
        [StringValue("AuditEvents5700.SWINGBOLT_ENGAGE_RETRACT")]
        SWINGBOLT_ENGAGE_RETRACT,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_ENABLED")]
        LATCH_HOLDBACK_ENABLED,
        [StringValue("AuditEvents5700.LATCH_HOLDBACK_DISABLED")]
        LATCH_HOLDBACK_DISABLED,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_LATCH_HOLDBACK")]
        LOCK_FUNCTION_BHMA_LATCH_HOLDBACK,
        [StringValue("AuditEvents5700.LOCK_FUNCTION_BHMA_SWINGBOLT")]
        LOCK_FUNCTION_BHMA_SWINGBOLT,
        [StringValue("AuditEvents5700.WI_ZAC_ENTERED")]
        WI_ZAC_ENTERED,
        [StringValue("AuditEvents5700.WI_ZAC_ACCEPTED")]
        WI_ZAC_ACCEPTED,
        [StringValue("AuditEvents5700.WI_ZAC_REJECTED")]
        WI_ZAC_REJECTED,
        [StringValue("AuditEvents5700.WI_PAGE_LOCK")]
        WI_PAGE_LOCK,
        [StringValue("AuditEvents5700.WI_EMERGENCY_LOCKDOWN")]
        WI_EMERGENCY_LOCKDOWN,
        [StringValue("AuditEvents5700.WI_EMERGENCY_PASSAGE")]
        WI_EMERGENCY_PASSAGE,
        [StringValue("AuditEvents5700.WI_CANCEL_EMERGENCY")]
        WI_CANCEL_EMERGENCY,
        [StringValue("AuditEvents5700.WI_INDIVIDUAL_PASSAGE")]
        WI_INDIVIDUAL_PASSAGE,
        [StringValue("AuditEvents5700.WI_INDIVIDUAL_LOCKDOWN")]
        WI_INDIVIDUAL_LOCKDOWN,
        [StringValue("AuditEvents5700.WI_CANCEL_INDIVIDDUAL")]
        WI_CANCEL_INDIVIDDUAL,
        [StringValue("AuditEvents5700.WI_RF_BOARD_DETECTED")]
        WI_RF_BOARD_DETECTED,
        [StringValue("AuditEvents5700.WI_RF_BOARD_NOT_DETECTED")]
        WI_RF_BOARD_NOT_DETECTED,
        [StringValue("AuditEvents5700.WI_CONNECTED_TO_NETWORK")]
        WI_CONNECTED_TO_NETWORK,
        [StringValue("AuditEvents5700.WI_ROGRAMMING")]
        WI_ROGRAMMING,
        [StringValue("AuditEvents5700.WI_REPROGRAMMING")]
        WI_REPROGRAMMING,
        [StringValue("AuditEvents5700.WI_DIAGNOSTICS")]
        WI_DIAGNOSTICS,
        [StringValue("AuditEvents5700.WI_REMOTE_UNLOCK")]
        WI_REMOTE_UNLOCK,
        [StringValue("AuditEvents5700.WI_CLOCK_UPDATED")]
        WI_CLOCK_UPDATED,
        [StringValue("AuditEvents5700.WI_STATUS")]
        WI_STATUS,
        [StringValue("AuditEvents5700.WI_AUDIT")]
        WI_AUDIT,
        [StringValue("AuditEvents5700.WI_REMOTE_COMMAND_FAILED")]
        WI_REMOTE_COMMAND_FAILED,
        [StringValue("AuditEvents5700.WI_KEYPAD_EMERGENCY_CANCEL")]
        WI_KEYPAD_EMERGENCY_CANCEL,
        [StringValue("AuditEvents5700.WI_KEYPAD_EMERGENCY_LOCKDOWN")]
        WI_KEYPAD_EMERGENCY_LOCKDOWN,
        [StringValue("AuditEvents5700.WI_KEYPAD_EMERGENCY_PASSAGE")]
        WI_KEYPAD_EMERGENCY_PASSAGE,
        [StringValue("AuditEvents5700.WI_WIRELESS_PROGRAMMING_DONE")]
        WI_WIRELESS_PROGRAMMING_DONE,
        [StringValue("AuditEvents5700.WI_WIRELESS_PROGRAMMING_FAILED")]
        WI_WIRELESS_PROGRAMMING_FAILED,
        [StringValue("AuditEvents5700.AUDIT_USER_HAS_NO_PROX")]
        AUDIT_USER_HAS_NO_PROX,
        [StringValue("AuditEvents5700.AUDIT_WIRELESS_EMERGENCY_NOT_SUPPORTED")]
        AUDIT_WIRELESS_EMERGENCY_NOT_SUPPORTED,
        /// <summary>
        /// The members from here to the end are out of numeric order. These two are fixed at 171
        /// and 172, and the following block restarts at 111.
        /// </summary>
        [StringValue("AuditEvents5700.AUDIT_WIRELESS_TEMP_CARD_CANCELED")]
        AUDIT_WIRELESS_TEMP_CARD_CANCELED = 171,
        [StringValue("AuditEvents5700.AUDIT_WIRELESS_TEMP_CARD_CANCEL_FAIL")]
        AUDIT_WIRELESS_TEMP_CARD_CANCEL_FAIL = 172,
        /// <summary>
        /// FILE_OPEN_FAIL through INVALID_LRC take 111 to 118 implicitly. That run must end at 118,
        /// because Unknown is fixed at 119 right after it.
        /// </summary>
        [StringValue("AuditEvents5700.FILE_OPEN_FAIL")]
        FILE_OPEN_FAIL = 111,
        [StringValue("AuditEvents5700.FILE_CLOSE_FAIL")]
        FILE_CLOSE_FAIL,
        [StringValue("AuditEvents5700.FILE_HEADER_WRITE_FAIL")]
        FILE_HEADER_WRITE_FAIL,
        [StringValue("AuditEvents5700.FILE_RECORD_WRITE_FAIL")]
        FILE_RECORD_WRITE_FAIL,
        [StringValue("AuditEvents5700.FILE_ADD_USER_FAIL")]
        FILE_ADD_USER_FAIL,
        [StringValue("AuditEvents5700.FILE_DELETE_USER_FAIL")]
        FILE_DELETE_USER_FAIL,
        [StringValue("AuditEvents5700.OTA_UNKNOWN_COMMAND")]
        OTA_UNKNOWN_COMMAND,
        [StringValue("AuditEvents5700.INVALID_LRC")]
        INVALID_LRC,
        /// <summary>
        /// A member named Unknown has its own code, 119. Its code is not 0, so
        /// default(AuditEvents5700) is BATTERY_CONNECTED.
        /// </summary>
        [StringValue("AuditEvents5700.Unknown")]
        Unknown = 119,
        /// <summary>
        /// OPENED_FROM_INSIDE is 120, and the implicit run after it ends with AUDIT_DOOR_SECURE at
        /// 127.
        /// </summary>
        [StringValue("AuditEvents5700.OPENED_FROM_INSIDE")]
        OPENED_FROM_INSIDE = 120,
        [StringValue("AuditEvents5700.PASSAGE_ENABLED_BY_THUMBTURN")]
        PASSAGE_ENABLED_BY_THUMBTURN,
        [StringValue("AuditEvents5700.PASSAGE_DISABLED_BY_THUMBTURN")]
        PASSAGE_DISABLED_BY_THUMBTURN,
        [StringValue("AuditEvents5700.ENABLE_RESIDENT_LOCKOUT_MODE")]
        ENABLE_RESIDENT_LOCKOUT_MODE,
        [StringValue("AuditEvents5700.DISABLE_RESIDENT_LOCKOUT_MODE")]
        DISABLE_RESIDENT_LOCKOUT_MODE,
        [StringValue("AuditEvents5700.AUDIT_DOOR_AJAR")]
        AUDIT_DOOR_AJAR,
        [StringValue("AuditEvents5700.AUDIT_DOOR_FORCED")]
        AUDIT_DOOR_FORCED,
        [StringValue("AuditEvents5700.AUDIT_DOOR_SECURE")]
        AUDIT_DOOR_SECURE,
        /// <summary>
        /// Explicit 173 continues the 171 and 172 group. The next member sets 128 explicitly, so
        /// the two runs do not collide.
        /// </summary>
        [StringValue("AuditEvents5700.WI_WIRELESS_SEQ_NUMBER_UPDT")]
        WI_WIRELESS_SEQ_NUMBER_UPDT = 173,
        /// <summary>
        /// 128 directly follows AUDIT_DOOR_SECURE (127). Any member added after this one without an
        /// explicit value would get 129.
        /// </summary>
        [StringValue("AuditEvents5700.AUDIT_ACCESS_BLOCKED_BY_LOCKDOWN")]
        AUDIT_ACCESS_BLOCKED_BY_LOCKDOWN = 128,
    };

    #endregion    
}
