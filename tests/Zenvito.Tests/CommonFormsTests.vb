Imports System.IO
Imports Xunit
Imports Zenvito.Library.CommonForms
Imports Zenvito.Library.Database

Public Class CommonFormsTests

    Public Class Sample
        <TableField("Name", GetType(String), False, True, True, True, 120)>
        Public Property Name As String
        <TableField("Id", GetType(Integer), True, False, False, True, 40)>
        Public Property Id As Integer
    End Class

    <Fact>
    Public Sub UserEmailConfigurationSavesReadsAndDeletesAUsersAddresses()
        ' A GUID-named folder under the temp path keeps each run's emails.xml apart from other
        ' runs; it is built with a trailing separator and removed at the end of the test.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim saved As New UserEmailConfiguration()
        saved.AddField("ops@example.com")
        saved.AddField("till@example.com")
        Assert.Equal(0, saved.SaveConfiguration(folder, "emails.xml", "user1"))

        Dim read As New UserEmailConfiguration()
        Assert.Equal(0, read.ReadConfiguration(folder, "emails.xml", "user1"))
        ' The count covers both saved addresses, and GetEmailAddress is zero-based in the order
        ' AddField was called, so index 1 is the second address added.
        Assert.Equal(2, read.lNoEmailAddress)
        Assert.Equal("till@example.com", read.GetEmailAddress(1))
        ' An unknown user returns 1 and also clears the count left over from the previous
        ' successful read on the same object, so lNoEmailAddress drops from 2 to 0.
        Assert.Equal(1, read.ReadConfiguration(folder, "emails.xml", "nobody"))
        Assert.Equal(0, read.lNoEmailAddress)

        ' Deleting one address by value leaves the other, which then moves up to index 0 on the
        ' next read.
        Assert.Equal(0, read.DeleteFieldNodes(folder, "emails.xml", "user1", "ops@example.com"))
        Assert.Equal(0, read.ReadConfiguration(folder, "emails.xml", "user1"))
        Assert.Equal(1, read.lNoEmailAddress)
        Assert.Equal("till@example.com", read.GetEmailAddress(0))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub UserEmailConfigurationKeepsAnAddressWithAnApostrophe()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim saved As New UserEmailConfiguration()
        ' The apostrophe appears in both the address and the user name, and both must come through
        ' the save and the read unchanged.
        saved.AddField("o'neill@example.com")
        Assert.Equal(0, saved.SaveConfiguration(folder, "emails.xml", "o'neill"))
        Dim read As New UserEmailConfiguration()
        Assert.Equal(0, read.ReadConfiguration(folder, "emails.xml", "o'neill"))
        Assert.Equal("o'neill@example.com", read.GetEmailAddress(0))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TableFieldInfoReadsThePropertyAttributes()
        ' Sample has two attributed properties, so PropertyCount must come out as 2; the last
        ' attribute argument is the width GetFieldWidth reports, 120 for Name and 40 for Id.
        Dim info As New TableFieldInfo(GetType(Sample))
        info.ReadFieldInfo()
        Assert.Equal(2, info.PropertyCount)
        ' The order in which ReadFieldInfo lists properties is not relied on, so the index of Name
        ' is found first and 1 - nameIndex gives Id, which works because there are exactly two
        ' properties.
        Dim nameIndex As Integer = If(info.GetPropertyName(0) = "Name", 0, 1)
        Assert.Equal(SqlFieldDefinition.FieldType.FieldTypeString, info.GetPropertyType(nameIndex))
        Assert.Equal(SqlFieldDefinition.FieldType.FieldTypeInteger, info.GetPropertyType(1 - nameIndex))
        Assert.True(info.IsSearchColumn(nameIndex))
        Assert.Equal(40, info.GetFieldWidth(1 - nameIndex))
        Assert.Equal("Id", info.GetPrimaryKeyColumn())
    End Sub

    Public Class Described
        ''' <summary>
        ''' Name carries a Description attribute beside TableField, so getting the width of 120 back
        ''' shows ReadFieldInfo picks TableField out of several attributes on one property.
        ''' </summary>
        <TableField("Name", GetType(String), False, True, True, True, 120), ComponentModel.Description("Customer name")>
        Public Property Name As String
    End Class

    <Fact>
    Public Sub TableFieldInfoReadsAPropertyThatCarriesAnotherAttributeToo()
        Dim info As New TableFieldInfo(GetType(Described))
        info.ReadFieldInfo()
        Assert.Equal(120, info.GetFieldWidth(0))
    End Sub

End Class
