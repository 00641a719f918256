' Command codes for a lock, written in hex so each fits in one byte, with &H30 to &H35 covering a
' file's open, header read and write, record read and write, and close.
Namespace Enums
    Public Enum EPlexLockComands
        CmdCUSTOMER_KEY = &H10
        CmdGET_STATUS = &H11
        CmdGET_DIAGNOSTIC = &H12
        CmdOPEN_FILE = &H30
        CmdREAD_FILE_HDR = &H31
        CmdWRITE_FILE_HDR = &H32
        CmdREAD_FILE_RECORD = &H33
        CmdWRITE_FILE_RECORD = &H34
        CmdCLOSE_FILE = &H35
        CmdREAD_CLOCK = &H40
        CmdSET_CLOCK = &H41
        ''' <summary>
        ''' The bootloader codes are split into two pairs, &amp;H55 and &amp;H56, then &amp;H65 and
        ''' &amp;H66.
        ''' </summary>
        CmdSTART_BOOTLOADER = &H55
        CmdBOOTLOADER_STATUS = &H56
        CmdSEND_ZAC = &H60
        CmdBOOTLOADER_INIT = &H65
        CmdBOOTLOADER_STORE = &H66
        CmdADD_USER = &H70
        CmdDELETE_USER = &H71
        CmdDISCONNECT = &H90
        CmdOPEN_PIPE = &HC1
        CmdSEND_PIPE = &HC2
        CmdCLOSE_PIPE = &HC3
        CmdSEND_CONFIG_TIMESTAMP = &HC4
        CmdGET_TIMESTAMP = &HC5
    End Enum
End Namespace
