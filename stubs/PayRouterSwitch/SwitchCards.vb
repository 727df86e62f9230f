' STAND-IN PayRouter switch (see PayRouterSwitch.vb, whose top lists the rules applied here): the
' gift cards it keeps balances for ("g", also 029's fuel card balance enquiry) and bulk PAN tokens ("BT").

Partial Public Class SwitchLedger

    Private Class GiftCard
        Public Balance As Long
        Public Cancelled As Boolean
    End Class

    ''' <summary>Gift cards by "merchant:card number".</summary>
    Private ReadOnly _giftCards As New Dictionary(Of String, GiftCard)

    ''' <summary>
    ''' "g": card (number or track 2), second card, function, currency, amount, reference, TLV data,
    ''' serial number, PTID, expiry (the cards kept here have none). N issues the card with the
    ''' amount as its balance, B loads the amount, S adds the (signed) amount, Q reads the balance,
    ''' X cancels, R revives, D de-issues. Answer: response code, balance, amount, user reference 3,
    ''' PIN information, transaction reference, merchant reference number.
    ''' </summary>
    Public Function GiftCardAdmin(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim pan As String = Field(f, 0).TrimStart(";"c).Split("="c)(0)
        Dim amount As Long = TextUtils.ConvertToLong(Field(f, 4))
        Dim key As String = request.MerchantId & ":" & pan
        Dim code As String = "A"
        Dim card As GiftCard = Nothing
        SyncLock Me
            _giftCards.TryGetValue(key, card)
            If Not ValidCardNumber(pan) Then
                code = "I"
            ElseIf Field(f, 3) <> "" AndAlso Not _settings.Currencies.Split(":"c).Contains(Field(f, 3)) Then
                code = "C"
            ElseIf Field(f, 2) = "N" Then
                If card IsNot Nothing Then
                    code = "L"
                Else
                    card = New GiftCard With {.Balance = amount}
                    _giftCards(key) = card
                End If
            ElseIf card Is Nothing Then
                code = "N"
            ElseIf card.Cancelled AndAlso Field(f, 2) <> "R" AndAlso Field(f, 2) <> "D" Then
                code = "X"
            Else
                Select Case Field(f, 2)
                    Case "B", "S"
                        If card.Balance + amount < 0 Then code = "Z" Else card.Balance += amount
                    Case "X", "R" : card.Cancelled = (Field(f, 2) = "X")
                    Case "D" : _giftCards.Remove(key)
                    Case "Q"
                    Case Else : code = "D"
                End Select
            End If
        End SyncLock
        Return request.Reply("g", SwitchPacket.Csv(code, If(card Is Nothing, "0", CStr(card.Balance)), CStr(amount), Field(f, 5), "",
            CStr(NextRef()), "0"))
    End Function

    ''' <summary>"BT": "number;expiry" fields split by ":", answered field by field with "token;scheme id"
    ''' (028's CardScheme numbering), or an empty field for a card the card rules refuse.</summary>
    Public Function BulkTokens(ByVal request As SwitchPacket) As SwitchPacket
        Dim cards() As String = {""}
        Dim count As Integer
        Call New CSVRecord(False, ":"c).BreakOutFields(cards, count, request.Payload)
        Dim tokens As New List(Of String)
        For Each card As String In cards.Take(count)
            Dim parts() As String = card.Split(";"c)
            Dim scheme As String = "", cardClass As String = "", message As String = ""
            If CheckCard(parts(0), "", scheme, cardClass, message) <> 0 Then
                tokens.Add("")
            Else
                tokens.Add(CardTokenOf(request.MerchantId, parts(0), If(parts.Length > 1, parts(1), "")) & ";" &
                    CStr({"MAESTRO", "VISA", "MASTERCARD", "AMEX"}.ToList().IndexOf(scheme) + 5))
            End If
        Next
        Dim payload As String = ""
        Call New CSVRecord(False, ":"c).BuildPacket(tokens.ToArray(), tokens.Count, payload)
        Return request.Reply("BT", payload)
    End Function

End Class
