' Loads e-voucher records from an evoucher.xml file into memory and returns them by position.
' FillEVoucherPANs must run first. It resets the count, splits each child element of the
' EVOUCHERINFO root into fields with CSVRecord, and appends the first four fields of each usable
' record to m_stVoucherInfo. GetEVoucherInfo then reads one record back by a 1-based index, which
' it checks against m_lNoPANs. Both methods return a status code and leave details in
' m_strErrorMessage and m_lErrorCode, which the read-only properties expose.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports Zenvito.Library.Common


Public Class PRClientEVoucher
    Private Const SUCCESS As Integer = 0
    Private Const gintNO_ERROR As Integer = 0
    Private Const FAILURE As Integer = 1

    ''' <summary>
    ''' One record per accepted element, holding its first four fields in order: PAN, phone company,
    ''' product, option.
    ''' </summary>
    Private Structure PRTOPUP_EVOUCHERINFO
        Dim strPAN As String
        Dim strPhoneCompany As String
        Dim strProduct As String
        Dim strOption As String
    End Structure

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Number of filled slots in m_stVoucherInfo; GetEVoucherInfo uses it as the highest valid
    ''' 1-based index.
    ''' </summary>
    Private m_lNoPANs As Integer
    Private m_stVoucherInfo() As PRTOPUP_EVOUCHERINFO

    Private Const FILENAME_EVOUCHER As String = "evoucher.xml"
    Private Const SECTION_EVOUCHERINFO As String = "EVOUCHERINFO"
    Private Const ITEM_NUMPANS As String = "PanCount"
    Private Const ITEM_EVOUCHERINFO As String = "EV"
    ''' <summary>
    ''' Minimum number of fields a record needs to be kept; fields past the fourth are ignored.
    ''' </summary>
    Private Const EVOUCHERINFO_FLDCNT As Short = 4


    Private Sub Class_Initialize_Renamed()
        'the class is being initialized
        m_strErrorMessage = ""
        m_lErrorCode = gintNO_ERROR

        m_lNoPANs = 0
    End Sub

    Public Sub New()
        MyBase.New()

        m_strErrorMessage = ""
        Class_Initialize_Renamed()
    End Sub

    Public ReadOnly Property lNoPans() As Integer
        Get
            lNoPans = m_lNoPANs
        End Get
    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Returns SUCCESS once the root element is opened and the loop ends, even if no record was
    ''' kept. Returns FAILURE with the error fields set if the file cannot be opened or its root is
    ''' not EVOUCHERINFO. The path returned by FileSystem.ParsePath is joined directly to the file
    ''' name, with no separator added.
    ''' </summary>
    Public Function FillEVoucherPANs(ByVal strConfigFileLoc As String) As Long
        Dim xmlRead As XmlReader = Nothing
        Dim xmlReadSet As XmlReaderSettings
        Dim strEVoucherInfo As String
        Dim arrEVoucherInfo() As String = {""}
        Dim intFldCnt As Short
        Dim csvBreakOut As CSVRecord

        Try
            FillEVoucherPANs = FAILURE

            strConfigFileLoc = FileSystem.ParsePath(strConfigFileLoc)

            xmlReadSet = New XmlReaderSettings()
            xmlReadSet.IgnoreWhitespace = True

            xmlRead = Xml.XmlReader.Create(strConfigFileLoc & FILENAME_EVOUCHER, xmlReadSet)
            ' Moves to the first node. ReadStartElement then requires the EVOUCHERINFO element and
            ' steps inside it; any other root throws into the outer Catch.
            xmlRead.Read()
            xmlRead.ReadStartElement(SECTION_EVOUCHERINFO)
            ' The count restarts at zero on each call, so a second call overwrites records from
            ' slot 0 instead of appending.
            m_lNoPANs = 0
            csvBreakOut = New CSVRecord()

            Do  'We read many lines into xmlRead, as we feed in one at a time.
                Try
                    ' The element's name is not checked, so the text of any child element is taken
                    ' as a record.
                    strEVoucherInfo = xmlRead.ReadElementString

                    ' A record is kept only if the split succeeds and yields at least four fields;
                    ' shorter rows are skipped with no error. For example, five elements where one
                    ' has three fields give m_lNoPANs = 4.
                    If csvBreakOut.BreakOutFields(arrEVoucherInfo, intFldCnt, strEVoucherInfo) = SUCCESS And intFldCnt >= EVOUCHERINFO_FLDCNT Then

                        ' Grows the array by one slot per kept record and keeps the earlier
                        ' entries; slot m_lNoPANs is the new last one.
                        ReDim Preserve m_stVoucherInfo(m_lNoPANs)
                        m_stVoucherInfo(m_lNoPANs).strPAN = arrEVoucherInfo(0)
                        m_stVoucherInfo(m_lNoPANs).strPhoneCompany = arrEVoucherInfo(1)
                        m_stVoucherInfo(m_lNoPANs).strProduct = arrEVoucherInfo(2)
                        m_stVoucherInfo(m_lNoPANs).strOption = arrEVoucherInfo(3)
                        m_lNoPANs += 1
                    End If
                Catch ex As Exception
                    'we've fallen off the end of the file - so we can just exit 
                    Exit Do
                End Try
            Loop

            xmlRead.Close()
            xmlRead = Nothing

            FillEVoucherPANs = SUCCESS
        Catch ex As Exception
            If xmlRead IsNot Nothing Then
                xmlRead.Close()
                xmlRead = Nothing
            End If
            m_strErrorMessage = "PRClientEVoucher.FillEVoucherPANs() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            FillEVoucherPANs = FAILURE
        End Try

    End Function

    ''' <summary>
    ''' lIndex is 1-based: with three records loaded, index 1 reads slot 0 and index 3 reads slot 2.
    ''' Index 0 or 4 returns FAILURE with ERRNO_EVOUCHER_GETTINGINFO and leaves the ByRef outputs
    ''' unchanged.
    ''' </summary>
    Public Function GetEVoucherInfo(ByVal lIndex As Integer, ByRef strPAN As String, ByRef strPhoneCompany As String, ByRef strProduct As String, ByRef strOption As String) As Integer

        Try
            If lIndex > 0 And lIndex <= m_lNoPANs Then
                strPAN = m_stVoucherInfo(lIndex - 1).strPAN
                strPhoneCompany = m_stVoucherInfo(lIndex - 1).strPhoneCompany
                strProduct = m_stVoucherInfo(lIndex - 1).strProduct
                strOption = m_stVoucherInfo(lIndex - 1).strOption

                GetEVoucherInfo = SUCCESS
            Else
                GetEVoucherInfo = FAILURE

                m_strErrorMessage = "Error getting EVoucher info line " & lIndex
                m_lErrorCode = ERRNO_EVOUCHER_GETTINGINFO
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientEVoucher.GetEVoucherInfo() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetEVoucherInfo = FAILURE
        End Try

    End Function

#Region "Properties"

    ''' <summary>
    ''' Session reference held for callers; nothing in this class reads it.
    ''' </summary>
    Private _session As Zenvito.Library.PrClient.PRClientSession
    Public Property Session() As Zenvito.Library.PrClient.PRClientSession
        Get
            Session = _session
        End Get
        Set(ByVal value As Zenvito.Library.PrClient.PRClientSession)
            _session = value
        End Set
    End Property

#End Region

End Class
