' Holds one homepage block's placement (column and sort order), its type and content, and an array
' of item objects, with an XML type namespace for serialization. The copy constructor builds an
' independent duplicate: scalar fields are copied and each item is rebuilt through
' HomepageBlockItem's own copy constructor, so the new block does not share the source's array.
Namespace Content
    <Serializable(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Content/HomepageBlock")> _
    Public Class HomepageBlock
        Private _ID As Integer = 0
        Private _ColumnNumber As Integer = 0
        ''' <summary>
        ''' SortOrder starts at 1 while ID and ColumnNumber start at 0, so a block built with the
        ''' empty constructor is a CustomHTML block with empty content and no items array.
        ''' </summary>
        Private _SortOrder As Integer = 1
        Private _BlockType As HomepageBlockType = HomepageBlockType.CustomHTML
        Private _BlockContent As String = ""
        ''' <summary>
        ''' Stays Nothing until assigned or copied, so readers must check for Nothing before using
        ''' Length.
        ''' </summary>
        Private _Items As HomepageBlockItem()

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property ColumnNumber() As Integer
            Get
                Return _ColumnNumber
            End Get
            Set(ByVal Value As Integer)
                _ColumnNumber = Value
            End Set
        End Property
        Public Property SortOrder() As Integer
            Get
                Return _SortOrder
            End Get
            Set(ByVal Value As Integer)
                _SortOrder = Value
            End Set
        End Property
        Public Property BlockType() As HomepageBlockType
            Get
                Return _BlockType
            End Get
            Set(ByVal Value As HomepageBlockType)
                _BlockType = Value
            End Set
        End Property
        Public Property BlockContent() As String
            Get
                Return _BlockContent
            End Get
            Set(ByVal Value As String)
                _BlockContent = Value
            End Set
        End Property
        Public Property Items() As HomepageBlockItem()
            Get
                Return _Items
            End Get
            Set(ByVal Value As HomepageBlockItem())
                _Items = Value
            End Set
        End Property

        Public Sub New()
            ' Empty Shell
        End Sub
        ''' <summary>
        ''' hb must not be Nothing, since its properties are read before anything else.
        ''' </summary>
        Public Sub New(ByVal hb As HomepageBlock)
            _ID = hb.ID
            _ColumnNumber = hb.ColumnNumber
            _SortOrder = hb.SortOrder
            _BlockType = hb.BlockType
            _BlockContent = hb.BlockContent
            ' A source with no items, or an empty array, leaves _Items as Nothing rather than a
            ' zero-length array. For a source with 3 items, ReDim makes indexes 0 to 2 and each
            ' slot gets a new copy.
            If hb.Items IsNot Nothing AndAlso hb.Items.Length > 0 Then
                ReDim Me._Items(hb.Items.Length - 1)
                For i As Integer = 0 To hb.Items.Length - 1
                    _Items(i) = New HomepageBlockItem(hb.Items(i))
                Next
            End If
        End Sub

    End Class
End Namespace
