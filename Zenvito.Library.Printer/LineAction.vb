' Holds a set of Boolean flags, each naming one formatting or control instruction for a receipt
' line. ReceiptLineInterpreter creates one LineAction per tag it finds, with a single flag set,
' and queues it. Callers read the queue back through GetNextAction and act on whichever flag is
' true.
Option Strict On
Option Explicit On


Public Class LineAction

#Region " Member Variables "
    Private _lineFeedField As Boolean

    Private _centreField As Boolean

    Private _inverseField As Boolean

    Private _boldField As Boolean

    Private _tallField As Boolean

    Private _intencityField As Boolean

    Private _barcode1Field As Boolean

    Private _barcode2Field As Boolean

    Private _imageField As Boolean

    Private _paperCut As Boolean

    Private _blankLine As Boolean

    Private _extendField As Boolean

#End Region

    ''' <summary>
    ''' Every flag starts false, so a fresh instance requests no action until one property is set.
    ''' </summary>
    Public Sub New()

        _lineFeedField = False

        _centreField = False

        _inverseField = False

        _boldField = False

        _tallField = False

        _intencityField = False

        _barcode1Field = False

        _barcode2Field = False

        _imageField = False

        _paperCut = False

        _blankLine = False

        _extendField = False

    End Sub

#Region " Properties "
    Public Property LineFeed() As Boolean
        Get
            Return Me._lineFeedField
        End Get
        Set(value As Boolean)
            Me._lineFeedField = value
        End Set
    End Property

    ''' <summary>
    ''' Set for &lt;CENTER&gt; and &lt;C&gt;, and also queued ahead of the Inverse action for
    ''' &lt;INVERSE&gt; and &lt;I&gt;.
    ''' </summary>
    Public Property Centre() As Boolean
        Get
            Return Me._centreField
        End Get
        Set(value As Boolean)
            Me._centreField = value
        End Set
    End Property

    ''' <summary>
    ''' Set for the &lt;INVERSE&gt; and &lt;I&gt; tags; those tags also queue a separate Centre
    ''' action.
    ''' </summary>
    Public Property Inverse() As Boolean
        Get
            Return Me._inverseField
        End Get
        Set(value As Boolean)
            Me._inverseField = value
        End Set
    End Property

    ''' <summary>
    ''' Set for &lt;BOLD&gt; or &lt;B&gt;, but only when more than one character of text remains and
    ''' the line ends at its closing tag.
    ''' </summary>
    Public Property Bold() As Boolean
        Get
            Return Me._boldField
        End Get
        Set(value As Boolean)
            Me._boldField = value
        End Set
    End Property

    ''' <summary>
    ''' Set for &lt;TALL&gt; or &lt;T&gt; when more than one character of text remains after both
    ''' tags are removed.
    ''' </summary>
    Public Property Tall() As Boolean
        Get
            Return Me._tallField
        End Get
        Set(value As Boolean)
            Me._tallField = value
        End Set
    End Property

    ''' <summary>
    ''' Set for the &lt;INTENCITY&gt; tag, spelled as here.
    ''' </summary>
    Public Property Intencity() As Boolean
        Get
            Return Me._intencityField
        End Get
        Set(value As Boolean)
            Me._intencityField = value
        End Set
    End Property

    ''' <summary>
    ''' Barcode1 comes from &lt;BC&gt; and Barcode2 from &lt;BC2&gt;; the two tags are checked
    ''' separately.
    ''' </summary>
    Public Property Barcode1() As Boolean
        Get
            Return Me._barcode1Field
        End Get
        Set(value As Boolean)
            Me._barcode1Field = value
        End Set
    End Property

    Public Property Barcode2() As Boolean
        Get
            Return Me._barcode2Field
        End Get
        Set(value As Boolean)
            Me._barcode2Field = value
        End Set
    End Property

    ''' <summary>
    ''' Set when the line carries an &lt;IMG&gt; tag.
    ''' </summary>
    Public Property Image() As Boolean
        Get
            Return Me._imageField
        End Get
        Set(ByVal value As Boolean)
            Me._imageField = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the &lt;TearOff&gt; tag, which has no closing form.
    ''' </summary>
    Public Property CutPaper() As Boolean
        Get
            Return Me._paperCut
        End Get
        Set(value As Boolean)
            Me._paperCut = value
        End Set
    End Property

    ''' <summary>
    ''' Set when the line is empty or only whitespace, before any tag is checked.
    ''' </summary>
    Public Property BlankLine() As Boolean
        Get
            Return Me._blankLine
        End Get
        Set(value As Boolean)
            Me._blankLine = value
        End Set
    End Property

    ''' <summary>
    ''' Set when the line carries an &lt;EXTEND&gt; tag.
    ''' </summary>
    Public Property ExtendField() As Boolean
        Get
            Return Me._extendField
        End Get
        Set(value As Boolean)
            Me._extendField = value
        End Set
    End Property
#End Region

End Class
