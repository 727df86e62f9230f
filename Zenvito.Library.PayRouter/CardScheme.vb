' Translates between three forms of a payment scheme: the one-character codes a pay terminal
' sends, the lower-case scheme names, and the numeric CardSchemeId enum. The two forward lookups,
' GetCardSchemeIDFromPayTerminalId and GetCardSchemeIdFromSchemeName, start from Other and replace
' it only on an exact whole-string match. An unknown or empty input therefore comes back as Other,
' and a Nothing input is first logged as a warning. GetSchemeNameFromSchemeId runs the other way,
' returning the name constant for an ID or an empty string when the value has no Case. The class
' holds no instance state, so the three methods depend only on their argument and the private
' constants and can be called in any order.
Option Strict On
Option Explicit On
Option Infer On
Imports Zenvito.Library.Common

''' <summary>
''' Holds only constants and a nested enum. The methods are instance methods, so callers need an
''' instance, but any instance gives the same results because nothing is stored per object.
''' </summary>
Public Class CardScheme

#Region "Private Constants"

    ''' <summary>
    ''' Names that GetCardSchemeIdFromSchemeName matches and GetSchemeNameFromSchemeId returns. The
    ''' file does not set Option Compare, so unless the project sets Text, comparison is binary and
    ''' case-sensitive: "Visa" does not match "visa" and yields Other. Each string must stay unique,
    ''' because Select Case takes the first matching Case and would hide any later scheme with the
    ''' same text.
    ''' </summary>
    Private Const SchemeNameUkMaestro As String = "uk maestro"
    Private Const SchemeNameSolo As String = "solo"
    Private Const SchemeNameLaser As String = "laser"
    ''' <summary>
    ''' Written without a space, unlike "debit mastercard" and "uk maestro". Matching compares whole
    ''' strings, so "visa debit" returns Other.
    ''' </summary>
    Private Const SchemeNameVisaDebit As String = "visadebit"
    Private Const SchemeNameElectron As String = "electron"
    Private Const SchemeNameMaestro As String = "maestro"
    Private Const SchemeNameVisa As String = "visa"
    Private Const SchemeNameMastercard As String = "mastercard"
    Private Const SchemeNameAmex As String = "amex"
    Private Const SchemeNameDiners As String = "diners"
    Private Const SchemeNameNonCreditDebit As String = "noncreditdebit"
    Private Const SchemeNameJcb As String = "jcb"
    Private Const SchemeNameDebitMastercard As String = "debit mastercard"
    Private Const SchemeNameDiscover As String = "discover"
    Private Const SchemeNameUnionpay As String = "unionpay"
    Private Const SchemeNameStyle As String = "Style"
    Private Const SchemeNameArnottsCard As String = "arnotts card"
    Private Const SchemeNameDuet As String = "duet"
    Private Const SchemeNameGeTime As String = "getime"
    Private Const SchemeNameGeVentura As String = "geventura"
    Private Const SchemeNameCash As String = "cash"
    Private Const SchemeNameCheque As String = "cheque"
    Private Const SchemeNameVouchers As String = "vouchers"
    Private Const SchemeNameMisc1 As String = "misc1"
    Private Const SchemeNameMisc2 As String = "misc2"
    Private Const SchemeNameGift As String = "gift"
    Private Const SchemeNameGiftSmc As String = "giftsmc"
    Private Const SchemeNameGiftShaws As String = "giftshaws"
    Private Const SchemeNameGiftBt As String = "giftbt"
    Private Const SchemeNameGiftBms As String = "giftbms"
    Private Const SchemeNameGiftClerys As String = "giftclerys"
    Private Const SchemeNameBp As String = "bp"
    ''' <summary>
    ''' Maps to Allstar (101), while the shorter "allstar" further down maps to AllstarChip (129).
    ''' Whole-string matching keeps these apart, and the same applies to "bp"/"bp agency",
    ''' "topaz"/"topaz edc" and "top"/"topup".
    ''' </summary>
    Private Const SchemeNameAllstar As String = "allstar legacy"
    Private Const SchemeNamePhh As String = "phh"
    Private Const SchemeNameOverdrive As String = "overdrive"
    Private Const SchemeNameDiesel As String = "diesel"
    Private Const SchemeNameRoutex As String = "routex"
    Private Const SchemeNameDci As String = "dci"
    Private Const SchemeNameShell As String = "shell"
    Private Const SchemeNameEsso As String = "esso"
    Private Const SchemeNameTopaz As String = "topaz"
    Private Const SchemeNameBpAgency As String = "bp agency"
    Private Const SchemeNameChargecard As String = "chargecard"
    Private Const SchemeNameFuelNet As String = "fuelnet"
    Private Const SchemeNameMorgan As String = "morgan"
    Private Const SchemeNameNational As String = "national"
    Private Const SchemeNameTexaco As String = "texaco"
    Private Const SchemeNameFastFuel As String = "fastfuel"
    Private Const SchemeNameFuelServ As String = "fuelserv"
    Private Const SchemeNameTop As String = "top"
    Private Const SchemeNameInvalidPetrol As String = "invalid petrol"
    Private Const SchemeNameCsc As String = "csc"
    Private Const SchemeNameUta As String = "uta"
    Private Const SchemeNameCampus As String = "campus"
    Private Const SchemeNameIds As String = "ids"
    Private Const SchemeNameAllstarPrivate As String = "allstarprivate"
    Private Const SchemeNameAllstarVirtual As String = "allstarvirtual"
    Private Const SchemeNameKeyfuels As String = "keyfuels"
    Private Const SchemeNameMyFuel As String = "myfuel"
    Private Const SchemeNameAllstarChip As String = "allstar"
    Private Const SchemeNamePumpPrice As String = "pump price"
    Private Const SchemeNameTopazEdc As String = "topaz edc"
    ''' <summary>
    ''' This exact spelling is both accepted and returned for GreenFuelCards, so the two directions
    ''' agree.
    ''' </summary>
    Private Const SchemeNameGreenFuelCardds As String = "greenfuelcards"
    Private Const SchemeNameDkv As String = "dkv"
    Private Const SchemeNameTopup As String = "topup"
    Private Const SchemeNameRubis As String = "rubis card"
    Private Const SchemeNameGibOil As String = "gib oil"
    Private Const SchemeNameZappaTag As String = "zapa tag"
    Private Const SchemeNameOther As String = "other"
#End Region

#Region "Pay Terminal constants"

    ''' <summary>
    ''' Single-character terminal codes, where case matters: "U" is UkMaestro but "u" is FastFuel,
    ''' and "d" is Bp but "D" is Uta. Every character in this region is used once. A repeated
    ''' character would only ever reach the earlier Case in GetCardSchemeIDFromPayTerminalId.
    ''' </summary>
    Private Const PayTerminalUkMaestro As String = "U"
    Private Const PayTerminalSolo As String = "S"
    Private Const PayTerminalLaser As String = "L"
    Private Const PayTerminalVisaDebit As String = "Q"
    Private Const PayTerminalElectron As String = "E"
    Private Const PayTerminalMaestro As String = "R"
    Private Const PayTerminalVisa As String = "V"
    Private Const PayTerminalMastercard As String = "M"
    Private Const PayTerminalAmex As String = "A"
    Private Const PayTerminalDiners As String = "I"
    Private Const PayTerminalNonCreditDebit As String = "1"
    Private Const PayTerminalJcb As String = "J"
    Private Const PayTerminalDebitMastercard As String = "W"
    Private Const PayTerminalStyle As String = "T"
    Private Const PayTerminalArnottsCard As String = "K"
    Private Const PayTerminalDuet As String = "Z"
    Private Const PayTerminalGeTime As String = "Y"
    Private Const PayTerminalGeVentura As String = "2"
    Private Const PayTerminalCash As String = "3"
    Private Const PayTerminalCheque As String = "4"
    Private Const PayTerminalVouchers As String = "5"
    Private Const PayTerminalMisc1 As String = "6"
    Private Const PayTerminalMisc2 As String = "7"
    Private Const PayTerminalGift As String = "G"
    Private Const PayTerminalGiftSmc As String = "8"
    Private Const PayTerminalGiftShaws As String = "9"
    Private Const PayTerminalGiftBt As String = "a"
    Private Const PayTerminalGiftBms As String = "b"
    Private Const PayTerminalGiftClerys As String = "c"
    Private Const PayTerminalBp As String = "d"
    Private Const PayTerminalAllstar As String = "e"
    Private Const PayTerminalPhh As String = "f"
    Private Const PayTerminalOverdrive As String = "g"
    Private Const PayTerminalDiesel As String = "h"
    Private Const PayTerminalRoutex As String = "i"
    Private Const PayTerminalDci As String = "j"
    Private Const PayTerminalShell As String = "k"
    Private Const PayTerminalEsso As String = "l"
    Private Const PayTerminalShellAccount As String = "m"
    Private Const PayTerminalTopaz As String = "n"
    Private Const PayTerminalBpAgency As String = "o"
    Private Const PayTerminalChargecard As String = "p"
    Private Const PayTerminalFUELNET As String = "q"
    Private Const PayTerminalMORGAN As String = "r"
    Private Const PayTerminalNATIONAL As String = "s"
    Private Const PayTerminalTEXACO As String = "t"
    Private Const PayTerminalFASTFUEL As String = "u"
    Private Const PayTerminalFUELSERV As String = "v"
    Private Const PayTerminalINVALIDPETROL As String = "w"
    Private Const PayTerminalTOPUP As String = "x"
    Private Const PayTerminalZAPPATAG As String = "y"
    Private Const PayTerminalOTHER As String = "O"

    ''' <summary>
    ''' A further set of upper-case codes. No terminal code exists anywhere in this region for
    ''' Discover, Unionpay, Keyfuels, Myfuel, AllstarChip, PumpPrice, TopazEdc, GreenFuelCards, Dkv
    ''' or GibOil, so GetCardSchemeIDFromPayTerminalId can never return those IDs.
    ''' </summary>
    Private Const PayTerminalTop As String = "B"
    Private Const PayTerminalCsc As String = "C"
    Private Const PayTerminalUta As String = "D"
    Private Const PayTerminalCampus As String = "F"
    Private Const PayTerminalIds As String = "H"
    Private Const PayTerminalAllstarPrivate As String = "P"
    Private Const PayTerminalAllstarVirtual As String = "N"

#End Region

    ''' <summary>
    ''' Integer IDs grouped in bands with gaps: 0–14, 40–44, 50–54, 70–75, 100–134, then 201 and
    ''' 301, with Other at -1. A CardSchemeId variable that was never assigned holds 0, which is
    ''' UkMaestro, not Other. Code that relies on a default must therefore set Other explicitly, as
    ''' each lookup here does.
    ''' </summary>
    Public Enum CardSchemeId
        [UkMaestro] = 0
        [Solo] = 1
        [Laser] = 2
        [VisaDebit] = 3
        [Electron] = 4
        [Maestro] = 5
        [Visa] = 6
        [Mastercard] = 7
        [Amex] = 8
        [Diners] = 9
        [NonCreditDebit] = 10
        [Jcb] = 11
        [DebitMastercard] = 12
        [Discover] = 13
        [Unionpay] = 14
        [Style] = 40
        [ArnottsCard] = 41
        [Duet] = 42
        [GeTime] = 43
        [GeVentura] = 44
        [Cash] = 50
        [Cheque] = 51
        [Vouchers] = 52
        [Misc1] = 53
        [Misc2] = 54
        [Gift] = 70
        [GiftSmc] = 71
        [GiftShaws] = 72
        [GiftBt] = 73
        [GiftBms] = 74
        [GiftClerys] = 75
        [Bp] = 100
        [Allstar] = 101
        [Phh] = 102
        [Overdrive] = 103
        [Diesel] = 104
        [Routex] = 105
        [Dci] = 106
        [Shellcard] = 107
        [Esso] = 108
        [RubisCard] = 109
        [Topaz] = 110
        [BpAgency] = 111
        [ChargeCard] = 112
        [Fuelnet] = 113
        [Morgan] = 114
        [National] = 115
        [Texaco] = 116
        [FastFuel] = 117
        [FuelServ] = 118
        [Top] = 119
        [InvalidPetrol] = 120
        [Csc] = 121
        [Uta] = 122
        [Campus] = 123
        [Ids] = 124
        [AllstarPrivate] = 125
        [AllstarVirtual] = 126
        [Keyfuels] = 127
        [Myfuel] = 128
        [AllstarChip] = 129
        [PumpPrice] = 130
        [TopazEdc] = 131
        [GreenFuelCards] = 132
        [Dkv] = 133
        [GibOil] = 134
        ''' <summary>
        ''' Topup (201) and ZappaTag (301) lie outside the 100 band, but both still have terminal
        ''' codes ("x" and "y") and scheme names, so all three methods cover them.
        ''' </summary>
        [Topup] = 201
        [ZappaTag] = 301
        ''' <summary>
        ''' -1 lies outside every band, so it never equals another member. It is the starting value
        ''' of both forward lookups and is turned into "other" by GetSchemeNameFromSchemeId.
        ''' </summary>
        [Other] = -1
        ' Aliases of 016: the older names of Visa Debit and Electron; Eurocard is Mastercard's
        VISA_DELTA = VisaDebit
        ''' <summary>
        ''' These aliases share their targets' values, so a Select Case on the enum cannot tell them
        ''' apart: VISA_DELTA behaves as VisaDebit and yields "visadebit". Enum ToString on such a
        ''' value may return either name.
        ''' </summary>
        VISA_ELECTRON = Electron
        EUROCARD = Mastercard
    End Enum

    ''' <summary>
    ''' Finds the ID for a terminal code with a Select Case over the one-character constants. The
    ''' input is not trimmed or case-folded, so "V " returns Other and "v" returns FuelServ, not
    ''' Visa.
    ''' </summary>
    Public Function GetCardSchemeIDFromPayTerminalId(ByVal payterminalId As String) As CardSchemeId
        Dim schemeid As CardSchemeId = CardSchemeId.[Other]
        ' Logs a warning and returns Other. The check only adds the log entry: VB compares a
        ' Nothing string as empty, and no Case is empty, so Nothing would reach Case Else and
        ' yield Other anyway.
        If payterminalId Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return schemeid
        End If

        ' Example: "q" matches PayTerminalFUELNET and returns Fuelnet (113), while "Q" matches
        ' PayTerminalVisaDebit and returns VisaDebit (3).
        Select Case payterminalId
            Case PayTerminalUkMaestro 'UK Maestro
                schemeid = CardSchemeId.[UkMaestro]
            Case PayTerminalSolo 'Solo
                schemeid = CardSchemeId.[Solo]
            Case PayTerminalLaser 'Laser
                schemeid = CardSchemeId.[Laser]
            Case PayTerminalVisaDebit 'Visa Debit
                schemeid = CardSchemeId.[VisaDebit]
            Case PayTerminalElectron 'Electron
                schemeid = CardSchemeId.[Electron]
            Case PayTerminalMaestro 'Maestro
                schemeid = CardSchemeId.[Maestro]
            Case PayTerminalVisa 'Visa
                schemeid = CardSchemeId.[Visa]
            Case PayTerminalMastercard 'Mastercard
                schemeid = CardSchemeId.[Mastercard]
            Case PayTerminalAmex 'Amex
                schemeid = CardSchemeId.[Amex]
            Case PayTerminalDiners 'Diners
                schemeid = CardSchemeId.[Diners]
            Case PayTerminalNonCreditDebit 'Non credit / debit payterminalId
                schemeid = CardSchemeId.[NonCreditDebit]
            Case PayTerminalJcb 'Jcb
                schemeid = CardSchemeId.[Jcb]
            Case PayTerminalDebitMastercard 'Debit Mastercard
                schemeid = CardSchemeId.[DebitMastercard]
            Case PayTerminalStyle 'Style
                schemeid = CardSchemeId.Style
            Case PayTerminalArnottsCard 'Arnotts
                schemeid = CardSchemeId.ArnottsCard
            Case PayTerminalDuet 'Duet
                schemeid = CardSchemeId.Duet
            Case PayTerminalGeTime 'GeTime
                schemeid = CardSchemeId.GeTime
            Case PayTerminalGeVentura 'GeVentura
                schemeid = CardSchemeId.GeVentura
            Case PayTerminalCash 'Cash
                schemeid = CardSchemeId.Cash
            Case PayTerminalCheque 'Cheque
                schemeid = CardSchemeId.Cheque
            Case PayTerminalVouchers 'Vouchers
                schemeid = CardSchemeId.Vouchers
            Case PayTerminalMisc1 'Misc1
                schemeid = CardSchemeId.Misc1
            Case PayTerminalMisc2 'Misc2
                schemeid = CardSchemeId.Misc2
            Case PayTerminalGift 'Gift
                schemeid = CardSchemeId.Gift
            Case PayTerminalGiftSmc 'Gift SMC
                schemeid = CardSchemeId.GiftSmc
            Case PayTerminalGiftShaws 'Gift Shaws
                schemeid = CardSchemeId.GiftShaws
            Case PayTerminalGiftBt 'Gift Boots
                schemeid = CardSchemeId.GiftBt
            Case PayTerminalGiftBms 'Gift B M Stores
                schemeid = CardSchemeId.GiftBms
            Case PayTerminalGiftClerys 'Gift Clerys
                schemeid = CardSchemeId.GiftClerys
            Case PayTerminalBp 'BP
                schemeid = CardSchemeId.Bp
            ' "e" yields Allstar (101). AllstarChip (129) has no terminal code, so it never comes
            ' out of this method.
            Case PayTerminalAllstar 'Allstar
                schemeid = CardSchemeId.Allstar
            Case PayTerminalPhh 'Phh
                schemeid = CardSchemeId.Phh
            Case PayTerminalOverdrive 'Overdrive
                schemeid = CardSchemeId.Overdrive
            Case PayTerminalDiesel 'Diesel
                schemeid = CardSchemeId.Diesel
            Case PayTerminalRoutex 'Routex
                schemeid = CardSchemeId.Routex
            Case PayTerminalDci 'Dci
                schemeid = CardSchemeId.Dci
            Case PayTerminalShell 'shellcard
                schemeid = CardSchemeId.Shellcard
            Case PayTerminalEsso 'esso
                schemeid = CardSchemeId.Esso
            ' An explicit "O" gives the same Other as the starting value, so the returned ID
            ' cannot tell "O" apart from an unknown code.
            Case PayTerminalOTHER 'other
                schemeid = CardSchemeId.Other
            Case PayTerminalTop
                schemeid = CardSchemeId.Top
            Case PayTerminalCsc
                schemeid = CardSchemeId.Csc
            Case PayTerminalUta
                schemeid = CardSchemeId.Uta
            Case PayTerminalCampus
                schemeid = CardSchemeId.Campus
            Case PayTerminalIds 'Ids
                schemeid = CardSchemeId.Ids
            Case PayTerminalAllstarPrivate 'Allstar Private
                schemeid = CardSchemeId.AllstarPrivate
            Case PayTerminalAllstarVirtual 'Allstar Virtual
                schemeid = CardSchemeId.AllstarVirtual
            ' The code "m" is held in PayTerminalShellAccount but yields RubisCard. Shellcard is
            ' reached only through "k" above.
            Case PayTerminalShellAccount 'Rubis Card
                schemeid = CardSchemeId.RubisCard
            Case PayTerminalTopaz 'Topaz
                schemeid = CardSchemeId.Topaz
            Case PayTerminalBpAgency 'BP Agency
                schemeid = CardSchemeId.BpAgency
            Case PayTerminalChargecard 'Charge Card
                schemeid = CardSchemeId.ChargeCard
            Case PayTerminalFUELNET 'FUELNET
                schemeid = CardSchemeId.Fuelnet
            Case PayTerminalMORGAN 'MORGAN
                schemeid = CardSchemeId.Morgan
            Case PayTerminalNATIONAL 'NATIONAL
                schemeid = CardSchemeId.National
            Case PayTerminalTEXACO 'TEXACO
                schemeid = CardSchemeId.Texaco
            Case PayTerminalFASTFUEL 'FAST FUEL
                schemeid = CardSchemeId.FastFuel
            Case PayTerminalFUELSERV 'FUELSERV
                schemeid = CardSchemeId.FuelServ
            Case PayTerminalINVALIDPETROL 'Invalid Petrol
                schemeid = CardSchemeId.InvalidPetrol
            Case PayTerminalTOPUP 'Top up
                schemeid = CardSchemeId.Topup
            Case PayTerminalZAPPATAG 'ZAPPA TAG
                schemeid = CardSchemeId.ZappaTag
            ' An unknown code, including the empty string, leaves schemeid at Other without any
            ' log entry, unlike the Nothing path.
            Case Else
        End Select
        Return schemeid
    End Function

    ''' <summary>
    ''' Maps a scheme name to its ID with an exact, untrimmed match, so callers must pass the stored
    ''' form, such as "debit mastercard" with its single space. Unlike the terminal lookup, it has a
    ''' Case for every named enum member, including Discover, Unionpay and the 127–134 IDs.
    ''' </summary>
    Public Function GetCardSchemeIdFromSchemeName(ByVal schemeName As String) As CardSchemeId
        Dim schemeid As CardSchemeId = CardSchemeId.Other
        ' Same Nothing handling as the terminal lookup: a warning entry, then Other.
        If schemeName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return schemeid
        End If

        ' Example: "allstar legacy" returns Allstar (101), "allstar" returns AllstarChip (129),
        ' and "Allstar" matches neither and returns Other.
        Select Case schemeName
            Case SchemeNameUkMaestro 'UK Maestro
                schemeid = CardSchemeId.[UkMaestro]
            Case SchemeNameSolo 'Solo
                schemeid = CardSchemeId.[Solo]
            Case SchemeNameLaser 'Laser
                schemeid = CardSchemeId.[Laser]
            Case SchemeNameVisaDebit 'Visa Debit
                schemeid = CardSchemeId.[VisaDebit]
            Case SchemeNameElectron 'Electron
                schemeid = CardSchemeId.[Electron]
            Case SchemeNameMaestro 'Maestro
                schemeid = CardSchemeId.[Maestro]
            Case SchemeNameVisa 'Visa
                schemeid = CardSchemeId.[Visa]
            Case SchemeNameMastercard 'Mastercard
                schemeid = CardSchemeId.[Mastercard]
            Case SchemeNameAmex 'Amex
                schemeid = CardSchemeId.[Amex]
            Case SchemeNameDiners 'Diners
                schemeid = CardSchemeId.[Diners]
            Case SchemeNameNonCreditDebit 'Non credit / debit 
                schemeid = CardSchemeId.[NonCreditDebit]
            Case SchemeNameJcb 'Jcb
                schemeid = CardSchemeId.[Jcb]
            Case SchemeNameDebitMastercard 'Debit Mastercard
                schemeid = CardSchemeId.[DebitMastercard]
            Case SchemeNameDiscover
                schemeid = CardSchemeId.Discover
            Case SchemeNameUnionpay
                schemeid = CardSchemeId.Unionpay
            ' Only the exact capitalised "Style" matches here, and "style" returns Other.
            ' GetSchemeNameFromSchemeId returns the same "Style", so a name produced by this class
            ' still maps back to CardSchemeId.Style.
            Case SchemeNameStyle
                schemeid = CardSchemeId.Style
            Case SchemeNameArnottsCard
                schemeid = CardSchemeId.ArnottsCard
            Case SchemeNameDuet
                schemeid = CardSchemeId.Duet
            Case SchemeNameGeTime
                schemeid = CardSchemeId.GeTime
            Case SchemeNameGeVentura
                schemeid = CardSchemeId.GeVentura
            Case SchemeNameCash
                schemeid = CardSchemeId.Cash
            Case SchemeNameCheque
                schemeid = CardSchemeId.Cheque
            Case SchemeNameVouchers
                schemeid = CardSchemeId.Vouchers
            Case SchemeNameMisc1
                schemeid = CardSchemeId.Misc1
            Case SchemeNameMisc2
                schemeid = CardSchemeId.Misc2
            Case SchemeNameGift
                schemeid = CardSchemeId.Gift
            Case SchemeNameGiftSmc
                schemeid = CardSchemeId.GiftSmc
            Case SchemeNameGiftShaws
                schemeid = CardSchemeId.GiftShaws
            Case SchemeNameGiftBt
                schemeid = CardSchemeId.GiftBt
            Case SchemeNameGiftBms
                schemeid = CardSchemeId.GiftBms
            Case SchemeNameGiftClerys
                schemeid = CardSchemeId.GiftClerys
            Case SchemeNameBp
                schemeid = CardSchemeId.Bp
            Case SchemeNameAllstar
                schemeid = CardSchemeId.Allstar
            Case SchemeNamePhh
                schemeid = CardSchemeId.Phh
            Case SchemeNameOverdrive
                schemeid = CardSchemeId.Overdrive
            Case SchemeNameDiesel
                schemeid = CardSchemeId.Diesel
            Case SchemeNameRoutex
                schemeid = CardSchemeId.Routex
            Case SchemeNameDci
                schemeid = CardSchemeId.Dci
            Case SchemeNameShell
                schemeid = CardSchemeId.Shellcard
            Case SchemeNameEsso
                schemeid = CardSchemeId.Esso
            ' "rubis card" is the only name that leads to RubisCard. There is no separate name for
            ' the "m" terminal code.
            Case SchemeNameRubis
                schemeid = CardSchemeId.RubisCard
            Case SchemeNameTopaz
                schemeid = CardSchemeId.Topaz
            Case SchemeNameBpAgency
                schemeid = CardSchemeId.BpAgency
            Case SchemeNameChargecard
                schemeid = CardSchemeId.ChargeCard
            Case SchemeNameFuelNet
                schemeid = CardSchemeId.Fuelnet
            Case SchemeNameMorgan
                schemeid = CardSchemeId.Morgan
            Case SchemeNameNational
                schemeid = CardSchemeId.National
            Case SchemeNameTexaco
                schemeid = CardSchemeId.Texaco
            Case SchemeNameFastFuel
                schemeid = CardSchemeId.FastFuel
            Case SchemeNameFuelServ
                schemeid = CardSchemeId.FuelServ
            Case SchemeNameInvalidPetrol
                schemeid = CardSchemeId.InvalidPetrol
            Case SchemeNameTopup
                schemeid = CardSchemeId.Topup
            Case SchemeNameZappaTag
                schemeid = CardSchemeId.ZappaTag
            ' An explicit "other" returns the same Other as the starting value.
            Case SchemeNameOther
                schemeid = CardSchemeId.Other
            Case SchemeNameTop
                schemeid = CardSchemeId.Top
            Case SchemeNameCsc
                schemeid = CardSchemeId.Csc
            Case SchemeNameUta
                schemeid = CardSchemeId.Uta
            Case SchemeNameCampus
                schemeid = CardSchemeId.Campus
            Case SchemeNameIds
                schemeid = CardSchemeId.Ids
            Case SchemeNameAllstarPrivate
                schemeid = CardSchemeId.AllstarPrivate
            Case SchemeNameAllstarVirtual
                schemeid = CardSchemeId.AllstarVirtual
            Case SchemeNameKeyfuels
                schemeid = CardSchemeId.Keyfuels
            Case SchemeNameMyFuel
                schemeid = CardSchemeId.Myfuel
            Case SchemeNameAllstarChip
                schemeid = CardSchemeId.AllstarChip
            Case SchemeNamePumpPrice
                schemeid = CardSchemeId.PumpPrice
            Case SchemeNameTopazEdc
                schemeid = CardSchemeId.TopazEdc
            Case SchemeNameGreenFuelCardds
                schemeid = CardSchemeId.GreenFuelCards
            Case SchemeNameDkv
                schemeid = CardSchemeId.Dkv
            Case SchemeNameGibOil
                schemeid = CardSchemeId.GibOil
            ' Any unlisted name, including the empty string, keeps the starting Other and writes
            ' nothing to the log.
            Case Else
        End Select
        Return schemeid
    End Function

    ''' <summary>
    ''' Reverse lookup from ID to scheme name. Every named member, Other included, has its own Case,
    ''' and each name maps back uniquely, so feeding the result into GetCardSchemeIdFromSchemeName
    ''' returns the same ID. For example, Shellcard gives "shell", which gives Shellcard again.
    ''' </summary>
    Public Function GetSchemeNameFromSchemeId(ByVal schemeId As CardSchemeId) As String
        ' Stays empty only for an integer cast into the enum with no matching member, such as
        ' CType(999, CardSchemeId). There is no Case Else and no log entry here, unlike the two
        ' forward lookups.
        Dim schemeName As String = ""
        ' Each enum value appears in exactly one Case, so the order of the Cases does not affect
        ' the result. A second Case for the same value would never be reached.
        Select Case schemeId
            Case CardSchemeId.UkMaestro
                schemeName = SchemeNameUkMaestro
            Case CardSchemeId.Solo
                schemeName = SchemeNameSolo
            Case CardSchemeId.Laser
                schemeName = SchemeNameLaser
            Case CardSchemeId.VisaDebit
                schemeName = SchemeNameVisaDebit
            Case CardSchemeId.Electron
                schemeName = SchemeNameElectron
            Case CardSchemeId.Maestro
                schemeName = SchemeNameMaestro
            Case CardSchemeId.Visa
                schemeName = SchemeNameVisa
            Case CardSchemeId.Mastercard
                schemeName = SchemeNameMastercard
            Case CardSchemeId.Amex
                schemeName = SchemeNameAmex
            Case CardSchemeId.Diners
                schemeName = SchemeNameDiners
            Case CardSchemeId.NonCreditDebit
                schemeName = SchemeNameNonCreditDebit
            Case CardSchemeId.Jcb
                schemeName = SchemeNameJcb
            Case CardSchemeId.DebitMastercard
                schemeName = SchemeNameDebitMastercard
            Case CardSchemeId.Discover
                schemeName = SchemeNameDiscover
            Case CardSchemeId.Unionpay
                schemeName = SchemeNameUnionpay
            Case CardSchemeId.Style
                schemeName = SchemeNameStyle
            Case CardSchemeId.ArnottsCard
                schemeName = SchemeNameArnottsCard
            Case CardSchemeId.Duet
                schemeName = SchemeNameDuet
            Case CardSchemeId.GeTime
                schemeName = SchemeNameGeTime
            Case CardSchemeId.GeVentura
                schemeName = SchemeNameGeVentura
            Case CardSchemeId.Cash
                schemeName = SchemeNameCash
            Case CardSchemeId.Cheque
                schemeName = SchemeNameCheque
            Case CardSchemeId.Vouchers
                schemeName = SchemeNameVouchers
            Case CardSchemeId.Misc1
                schemeName = SchemeNameMisc1
            Case CardSchemeId.Misc2
                schemeName = SchemeNameMisc2
            Case CardSchemeId.Gift
                schemeName = SchemeNameGift
            Case CardSchemeId.GiftSmc
                schemeName = SchemeNameGiftSmc
            Case CardSchemeId.GiftShaws
                schemeName = SchemeNameGiftShaws
            Case CardSchemeId.GiftBt
                schemeName = SchemeNameGiftBt
            Case CardSchemeId.GiftBms
                schemeName = SchemeNameGiftBms
            Case CardSchemeId.GiftClerys
                schemeName = SchemeNameGiftClerys
            Case CardSchemeId.Bp
                schemeName = SchemeNameBp
            Case CardSchemeId.Allstar
                schemeName = SchemeNameAllstar
            Case CardSchemeId.Phh
                schemeName = SchemeNamePhh
            Case CardSchemeId.Overdrive
                schemeName = SchemeNameOverdrive
            Case CardSchemeId.Diesel
                schemeName = SchemeNameDiesel
            Case CardSchemeId.Routex
                schemeName = SchemeNameRoutex
            Case CardSchemeId.Dci
                schemeName = SchemeNameDci
            Case CardSchemeId.Shellcard
                schemeName = SchemeNameShell
            Case CardSchemeId.Esso
                schemeName = SchemeNameEsso
            Case CardSchemeId.RubisCard
                schemeName = SchemeNameRubis
            Case CardSchemeId.Topaz
                schemeName = SchemeNameTopaz
            Case CardSchemeId.BpAgency
                schemeName = SchemeNameBpAgency
            Case CardSchemeId.ChargeCard
                schemeName = SchemeNameChargecard
            Case CardSchemeId.Fuelnet
                schemeName = SchemeNameFuelNet
            Case CardSchemeId.Morgan
                schemeName = SchemeNameMorgan
            Case CardSchemeId.National
                schemeName = SchemeNameNational
            Case CardSchemeId.Texaco
                schemeName = SchemeNameTexaco
            Case CardSchemeId.FastFuel
                schemeName = SchemeNameFastFuel
            Case CardSchemeId.FuelServ
                schemeName = SchemeNameFuelServ
            Case CardSchemeId.InvalidPetrol
                schemeName = SchemeNameInvalidPetrol
            ' Other (-1) becomes "other", which the name lookup turns back into Other, so the
            ' fallback value also survives a name round trip.
            Case CardSchemeId.Other
                schemeName = SchemeNameOther
            Case CardSchemeId.Top
                schemeName = SchemeNameTop
            Case CardSchemeId.Csc
                schemeName = SchemeNameCsc
            Case CardSchemeId.Uta
                schemeName = SchemeNameUta
            Case CardSchemeId.Campus
                schemeName = SchemeNameCampus
            Case CardSchemeId.Ids
                schemeName = SchemeNameIds
            Case CardSchemeId.AllstarPrivate
                schemeName = SchemeNameAllstarPrivate
            Case CardSchemeId.AllstarVirtual
                schemeName = SchemeNameAllstarVirtual
            Case CardSchemeId.Keyfuels
                schemeName = SchemeNameKeyfuels
            Case CardSchemeId.Myfuel
                schemeName = SchemeNameMyFuel
            Case CardSchemeId.AllstarChip
                schemeName = SchemeNameAllstarChip
            Case CardSchemeId.PumpPrice
                schemeName = SchemeNamePumpPrice
            Case CardSchemeId.TopazEdc
                schemeName = SchemeNameTopazEdc
            Case CardSchemeId.GreenFuelCards
                schemeName = SchemeNameGreenFuelCardds
            Case CardSchemeId.Dkv
                schemeName = SchemeNameDkv
            Case CardSchemeId.GibOil
                schemeName = SchemeNameGibOil
            Case CardSchemeId.Topup
                schemeName = SchemeNameTopup
            Case CardSchemeId.ZappaTag
                schemeName = SchemeNameZappaTag
        End Select
        ' Returns either a name constant or the empty string, never Nothing, so callers can
        ' compare the result without a null check.
        Return schemeName
    End Function

End Class
