' Binds a WinForms ComboBox to a key/value source through a BindingSource, showing each Value and
' using each Key as the item value. It then selects the entry that matches CurrentValue. Both
' methods return 0 on success and 1 if anything throws; exceptions are swallowed without logging.
Imports System.Drawing
Imports System.Windows.Forms

Public Class ComboBoxUtils

#Region "Methods"

    Public Shared Function FillComboBoxWithKeyValuePairInfo( _
                                    ByRef oBox As ComboBox, _
                                    ByRef comboSource As List(Of KeyValuePair(Of Integer, String)), _
                                    ByVal CurrentValue As Integer) As Integer

        Dim SelectedIndex As Integer = 0
        Dim returnCode As Integer = 1
        Dim index As Integer = 0


        Try
            oBox.DataSource = New BindingSource(comboSource, Nothing)
            oBox.DisplayMember = "Value"
            oBox.ValueMember = "Key"
            ' The loop does not stop at a match, so with duplicate keys the last match wins; if
            ' nothing matches, index 0 stays selected.
            For index = 0 To comboSource.Count - 1
                If (comboSource(index).Key = CurrentValue) Then
                    SelectedIndex = index
                End If
            Next

            oBox.SelectedIndex = SelectedIndex
            returnCode = 0
        Catch oException As Exception
        End Try
        Return returnCode
    End Function

    Public Shared Function FillComboBoxWithEnumInfo( _
                                   ByRef oBox As ComboBox, _
                                   ByRef EnumArray As Array, _
                                   ByVal CurrentValue As Integer) As Integer


        Dim SelectedIndex As Integer = 0
        Dim returnCode As Integer = 1
        Dim i As Integer

        Dim comboSource As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            For i = 0 To EnumArray.Length - 1
                ' Keys are the enum's integer values as strings, so SelectedValue is a string. Two
                ' enum members with the same value make Dictionary.Add throw, and the method then
                ' returns 1 without binding.
                comboSource.Add(CInt(EnumArray.GetValue(i)).ToString(), TextUtils.GetEnumDescription(CType(EnumArray.GetValue(i), System.Enum)))
                If (CInt(EnumArray.GetValue(i)) = CurrentValue) Then
                    SelectedIndex = i
                End If
            Next

            oBox.DataSource = New BindingSource(comboSource, Nothing)
            oBox.DisplayMember = "Value"
            oBox.ValueMember = "Key"
            oBox.SelectedIndex = SelectedIndex
            returnCode = 0
        Catch oException As Exception
        End Try


        Return returnCode
    End Function

#End Region

End Class
