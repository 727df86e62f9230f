' Holds printer constants, namely the BarcodeType enumeration naming barcode kinds.
Option Strict On
Option Explicit On

Public Module PrinterConstants
    Public Enum BarcodeType
        GlobalBlue
        Others
        CODE128
    End Enum
End Module
