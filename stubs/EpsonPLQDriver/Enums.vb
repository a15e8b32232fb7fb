' Stand-in for the passbook printer's driver API (EpsonPLQDriver): the values that the program names.

Public Enum ErrorCode
    SUCCESS = 0
    ERR_NO_PRINTER = 1
    ERR_NOT_OPENED = 2
    ERR_PAPER_NOT_INSERTED = 3
    ERR_MICR_UNREADABLE = 4
End Enum

Public Enum OpenType
    OT_USB
End Enum

Public Enum FunctionType
    FT_MICR
    FT_MICR_BASE_DEF
    FT_SET_BASE_PARAM
    FT_MICR_DEF
    FT_SET_MICR_PARAM
End Enum

Public Enum MfEjectType
    MF_EJECT_FRONT
End Enum

Public Enum MfMicrType
    MICR
    OCR
End Enum

Public Enum MfMicrFont
    E13B
    CMC7
End Enum

Public Enum MsrwFormat
    IBM3604
    DINISO
    ANSI
    IBM4746
    ISO7811
    HT2751CIZ
    ISO8484
End Enum

Public Enum MsrwIBMDataType
    NONE
    IBM_3C
    IBM_3F
End Enum

' The entries of MultiStatus, in this order.
Public Enum EscMcASBType
    ASB_PRINTER
    ASB_CHEQUE
    ASB_PASSBOOK
End Enum

Public Enum EscMcASB
    ASB_OFFLINE
    ASB_ONLINE
    ASB_NO_CHEQUE
    ASB_CHEQUE_INSERTED
    ASB_NO_PASSBOOK
    ASB_PASSBOOK_INSERTED
End Enum
