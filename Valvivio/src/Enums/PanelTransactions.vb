' Names panel-level transaction codes by fixed numbers, each set explicitly so declaration order
' has no effect. The numbers are sparse and no member is 0, so a default or unlisted code has no
' name here.
Namespace Enums
Public Enum PanelTransactions
    <LocalizedDescription("AlarmCleared", GetType(My.Resources.EnumResource))> AlarmCleared = 3
    <LocalizedDescription("PanelClearMemory", GetType(My.Resources.EnumResource))> PanelClearMemory = 34
    <LocalizedDescription("PanelReset", GetType(My.Resources.EnumResource))> PanelReset = 35
    <LocalizedDescription("TransactionBufferOverflow", GetType(My.Resources.EnumResource))> TransactionBufferOverflow = 36
    ''' <summary>
    ''' Failure and restore codes are not always adjacent numbers: ACUMasterCommsFailure is 62 but
    ''' ACUMasterCommsRestore is 73, while IOCommCardRestore and IOCommCardFailure are 91 and 92.
    ''' </summary>
    <LocalizedDescription("ACUMasterCommsFailure", GetType(My.Resources.EnumResource))> ACUMasterCommsFailure = 62
    <LocalizedDescription("ACUMasterCommsRestore", GetType(My.Resources.EnumResource))> ACUMasterCommsRestore = 73
    <LocalizedDescription("ECM_GCMTrouble", GetType(My.Resources.EnumResource))> ECM_GCMTrouble = 74
    <LocalizedDescription("ECM_GCMMessageTrouble", GetType(My.Resources.EnumResource))> ECM_GCMMessageTrouble = 75
    <LocalizedDescription("IOCommCardRestore", GetType(My.Resources.EnumResource))> IOCommCardRestore = 91
    <LocalizedDescription("IOCommCardFailure", GetType(My.Resources.EnumResource))> IOCommCardFailure = 92
    <LocalizedDescription("CommsRestored", GetType(My.Resources.EnumResource))> CommsRestored = 97
    <LocalizedDescription("CommsFailure", GetType(My.Resources.EnumResource))> CommsFailure = 98
    <LocalizedDescription("CommsErrorPreWarning", GetType(My.Resources.EnumResource))> CommsErrorPreWarning = 99
    ''' <summary>
    ''' From 149 to 156, each cleared or OK code is odd and its tripped or failed partner is the
    ''' next even number. For example, ACUTamperAlarmCleared is 153 and ACUTamperAlarmTripped is
    ''' 154.
    ''' </summary>
    <LocalizedDescription("EarlyPowerFailureAlarmCleared", GetType(My.Resources.EnumResource))> EarlyPowerFailureAlarmCleared = 149
    <LocalizedDescription("EarlyPowerFailureAlarmTripped", GetType(My.Resources.EnumResource))> EarlyPowerFailureAlarmTripped = 150
    <LocalizedDescription("ACUCoverOK", GetType(My.Resources.EnumResource))> ACUCoverOK = 151
    <LocalizedDescription("ACUCoverFAILED", GetType(My.Resources.EnumResource))> ACUCoverFAILED = 152
    <LocalizedDescription("ACUTamperAlarmCleared", GetType(My.Resources.EnumResource))> ACUTamperAlarmCleared = 153
    <LocalizedDescription("ACUTamperAlarmTripped", GetType(My.Resources.EnumResource))> ACUTamperAlarmTripped = 154
    <LocalizedDescription("RTC_SRAMBatteryOK", GetType(My.Resources.EnumResource))> RTC_SRAMBatteryOK = 155
    <LocalizedDescription("RTC_SRAMBatteryFAILED", GetType(My.Resources.EnumResource))> RTC_SRAMBatteryFAILED = 156
    <LocalizedDescription("PowerFail", GetType(My.Resources.EnumResource))> PowerFail = 159
    <LocalizedDescription("ReaderPowerFailBatteryFault", GetType(My.Resources.EnumResource))> ReaderPowerFailBatteryFault = 160
    ''' <summary>
    ''' The PIM tamper pair reverses that order, tripped at 161 and cleared at 162, so parity cannot
    ''' tell a fault from a restore.
    ''' </summary>
    <LocalizedDescription("PIMTamperTripped", GetType(My.Resources.EnumResource))> PIMTamperTripped = 161
    <LocalizedDescription("PIMTamperCleared", GetType(My.Resources.EnumResource))> PIMTamperCleared = 162
    <LocalizedDescription("PIMCommsFail", GetType(My.Resources.EnumResource))> PIMCommsFail = 164
    <LocalizedDescription("PIMCommsRestored", GetType(My.Resources.EnumResource))> PIMCommsRestored = 165
    ''' <summary>
    ''' EmergencyLockdown is 386 and CancelEmergency is 388, so 387 has no member.
    ''' </summary>
    <LocalizedDescription("EmergencyLockdown", GetType(My.Resources.EnumResource))> EmergencyLockdown = 386
    <LocalizedDescription("CancelEmergency", GetType(My.Resources.EnumResource))> CancelEmergency = 388
End Enum
End Namespace
