' Shows two prompts on one MainInterface, reusing one RequestDetails. The first is a Confirm
' question. Only if OK is clicked does a Numeric cashback prompt follow, and its text is shown in
' a message box if OK is clicked again. The function always returns 1.
Imports Zenvito.Library.Common
Imports Zenvito.Library.WPFClient

Public Class ClientTransaction

    Public Function DisplayClient()

        Dim req As RequestDetails = New RequestDetails
        Dim mi As MainInterface = New MainInterface()
        req.TypeofRequest = RequestConstants.RequestType.Confirm 'SHOULD START OFF WITH A CONFIRM TO CONTINUE?

        req.Message = "Do you want to Continue?"
        mi.Request = req
        mi.GetInputValue()

        If mi.OkClicked = True Then

            req.TypeofRequest = RequestConstants.RequestType.Numeric
            req.Message = "Enter Cashback Value"
            mi.Request = req
            Dim response As String = mi.GetInputValue

            If mi.OkClicked = True Then

                MsgBox(response)

            End If
        End If

        Return 1

    End Function

End Class
