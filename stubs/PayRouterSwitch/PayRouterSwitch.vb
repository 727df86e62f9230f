' STAND-IN: a small working replacement for the PayRouter payment switch, which is not in this
' repository and can't be had. Part 029 (ZenvitoLibraryPrClient), and through it 028 and 024's
' SqlService provider, is its client. It listens on 127.0.0.1 at the port given on the command
' line and answers the CSV header packets of 023's PayRouterProtocol framing, in the clear
' (encryption level 0) or wrapped in "Y" packets: level 1 (003's VisibleCharacter), levels 2 and 3
' (003's AES under the session key the client sends in an "s" packet, encrypted with this switch's
' RSA key, which it hands out in "k" packets, also to a client activating with its code):
'   P ping, i start PayRouter, L login, o logout, TI terminal instruction, C card enquiry, A authorise, S save and
'   ! offline upload, X cancel, $ and _ confirm, z receipt info, R report and I report line,
'   B batch and Q batch enquiry, F card token, BT bulk tokens, g gift card admin (also 029's fuel
'   card balance enquiry), the tax free packets ( refund data, ; save, : form info and ~ confirm,
'   BO, BR and BC barcode scanner open, read and close (the terminal's scanner reads the codes
'   given with -barcode or added to SwitchSettings.Barcodes), 1 card reader status and & remove
'   card (the terminal's reader holds the card given with -card or SwitchSettings.ReaderCard;
'   point 029's SMARTMANAGER IPAddress/PortNo at this switch), and the SQL_SERVICE packets handed
'   on to a database over ODBC.
' Anything else gets an E (error) packet. Only i, ! and _ (sent when a connection starts), and the
' scanner and card reader packets need no login. State is kept in memory for the life of the
' process; Stop and Start keep it.
'
' Decisions it takes, computed from the request (SwitchLedger):
'   login     the merchant id, client id and password must be one given with -merchant; the hash
'             sent must be SHA-512 of (SHA-256 of the password, date, time) -> else "D"; a date and
'             time more than 5 minutes from this machine's GMT -> "R"; a client logged in on another
'             connection that is still open -> "M"; else "A" with privileges by client type (P pay
'             terminal, C COM integrated, R report only, W web).
'   start     i: merchant id, client id and password must be one given with -merchant, else an
'             error; "D" when the -odbc database does not open with the user and password sent (or
'             there is no -odbc); "M" when this switch was started before; else "A". The pass phrase
'             and session key sent are not used; it never answers "P" (password expired).
'   reader    1 answers N with no card, else I (inserted), Q (swiped), W (tapped) or Z (keyed) as the
'             card was presented, and its class; a card enquiry with neither number nor track
'             takes the card in the reader, and asks for no data to be entered (the card is
'             present and its expiry read), giving a swiped card's track 2; an authorise with
'             neither (a tapped card) takes it too; & is acknowledged, the card stays.
'   card      13 to 19 digits with a valid Luhn check digit, else error 2800; scheme by prefix:
'             4 VISA, 51-55 and 2221-2720 MASTERCARD, 34 and 37 AMEX (credit), 50 and 56-69
'             MAESTRO (debit), any other prefix error 2801; an expiry (YYMM or YYMMDD) before
'             this month error 2900.
'   authorise the card rules above give a decline (not an error); then declined when the
'             currency is not one of -currencies, when sale + cash + gratuity is above -limit
'             (minor units, default 100000) or is 0 but for an account verification (V), when a
'             CV2 of 000 is sent, or when cash is asked for on a credit card; else authorised
'             with a 6-digit auth code made from the transaction reference and amount.
'   save      matches the authorisation of the same merchant, client, auth code and amount and
'             captures it; an offline upload (!) is stored as a new transaction (a card number
'             stored under this switch's RSA key, "index:ciphertext", decrypted) unless one with
'             the same original reference (user reference 4) was stored before.
'   cancel, confirm and receipt info (z) find the transaction by reference (error 16500 when
'             there is none).
'   token     F with action A: a card that passes the card rules gets "TK" and 16 hex digits of
'             the SHA-1 of merchant, number and expiry; other actions get an error. BT: the same
'             token for each "number;expiry" that passes the card rules, with its scheme id (028's
'             CardScheme: 5 MAESTRO, 6 VISA, 7 MASTERCARD, 8 AMEX), an empty field for the rest.
'   gift card g keeps a balance per merchant and card number (13 to 19 digits, Luhn, else I): N
'             issues it with the amount (L when issued), B loads, S adds the signed amount (Z
'             when the balance would go below 0), Q reads it, X cancels (then X to all but R
'             revive and D de-issue); a card never issued N, a currency not one of -currencies C.
'   tax free  ( refund data: the VAT held in the amount at the rate sent (20 when none), a fifth of
'             it kept as the admin fee, the rest refunded; ; save: declined (D) when the purchase is
'             not above 0 or its currency not one of -currencies, else a new form number (U) and a
'             form rendered from the request; : and ~ find the form by number (error 16500 when
'             there is none), ~ with type C cancels it.
'   batch     settles the captured, authorised, not cancelled transactions of the merchant (mode
'             A: all merchants, O and S: this client; S also closes the client's shift): refunds
'             are credits, the rest debits.
'
' Start:  mono PayRouterSwitch.exe -port 9100 -merchant 1001:1:secret[:ACTIVATIONCODE] [-merchant ...]
'         [-limit 100000] [-currencies GBP:EUR] [-instruction TYPE:DETAILS]
'         [-odbc "DSN=...;UID=...;PWD=..."] [-salt SALT] [-barcode CODE ...]
'         [-card D|S|C|K:NUMBER:YYMM]
' With -port 0 it takes a free port and prints it. It runs until the process is stopped (Ctrl+C).

Imports System.Threading

Public Class SwitchSettings
    Public Port As Integer = 0
    ''' <summary>Key "merchantId:clientId", value the client's password.</summary>
    Public Merchants As New Dictionary(Of String, String)
    ''' <summary>Key "merchantId:clientId", value the code the client activates with.</summary>
    Public ActivationCodes As New Dictionary(Of String, String)
    Public AmountLimit As Long = 100000
    Public Currencies As String = "GBP:EUR"
    ''' <summary>Terminal instruction "TYPE:DETAILS" that each client gets once, announced at login.</summary>
    Public Instruction As String = ""
    Public OdbcConnectionString As String = ""
    Public SqlSalt As String = ""
    ''' <summary>The card in the terminal's reader, "ENTRY:NUMBER:EXPIRY" (expiry YYMM; ENTRY as a card enquiry
    ''' gives it: D inserted, S swiped, C tapped, K keyed on the PED), or "" for none.</summary>
    Public ReaderCard As String = ""
    ''' <summary>Barcodes the terminal's scanner has read; the next BR or BC packet hands them out.</summary>
    Public Barcodes As New Concurrent.ConcurrentQueue(Of String)

    ''' <summary>"A" with the barcodes read since the last call (separated by character 28), or "N".</summary>
    Public Function ScannedBarcodes() As String
        Dim codes As New List(Of String)
        Dim code As String = Nothing
        While Barcodes.TryDequeue(code)
            codes.Add(code)
        End While
        Return SwitchPacket.Csv(If(codes.Count = 0, "N", "A"), String.Join(ChrW(28), codes))
    End Function

    Public Sub AddMerchant(ByVal merchantId As String, ByVal clientId As String, ByVal password As String)
        Merchants(merchantId & ":" & clientId) = password
    End Sub

    ''' <summary>Reads the command line switches listed at the top of this file.</summary>
    Public Shared Function FromCommandLine(ByVal args() As String) As SwitchSettings
        Dim settings As New SwitchSettings
        Dim i As Integer = 0
        While i < args.Length - 1
            Dim value As String = args(i + 1)
            Select Case args(i).ToLowerInvariant()
                Case "-port" : settings.Port = CInt(value)
                Case "-merchant"
                    Dim parts() As String = value.Split(":"c)
                    If parts.Length >= 3 Then settings.AddMerchant(parts(0), parts(1), parts(2))
                    If parts.Length = 4 Then settings.ActivationCodes(parts(0) & ":" & parts(1)) = parts(3)
                Case "-limit" : settings.AmountLimit = CLng(value)
                Case "-currencies" : settings.Currencies = value
                Case "-instruction" : settings.Instruction = value
                Case "-odbc" : settings.OdbcConnectionString = value
                Case "-salt" : settings.SqlSalt = value
                Case "-barcode" : settings.Barcodes.Enqueue(value)
                Case "-card" : settings.ReaderCard = value
            End Select
            i += 2
        End While
        Return settings
    End Function
End Class

Public Module PayRouterSwitchProgram
    Public Sub Main(ByVal args() As String)
        Dim settings As SwitchSettings = SwitchSettings.FromCommandLine(args)
        Dim server As New SwitchServer(settings)
        server.Start()
        Console.WriteLine("PayRouterSwitch listening on 127.0.0.1:" & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
