' Holds one item of a homepage content block: its text, its position by sort order, and the ID of
' the block it belongs to, with a copy constructor for duplicating an item.
Option Strict On
Option Explicit On 



Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.Utilities

Imports System.Web
Imports System.Xml.Serialization


Namespace Content

    <Serializable(), XmlTypeAttribute(Namespace:="http://schemas.store.example/2004/05/17/Content/HomepageBlockItem")> _
    Public Class HomepageBlockItem

#Region " Member Variables "
        Private _ID As Integer
        ''' <summary>
        ''' Orders items within a block; the default is 1, not 0.
        ''' </summary>
        Private _SortOrder As Integer
        Private _ItemContent As String 'Actual text 
        Private _BlockID As Integer 'FK to Block
#End Region

#Region " Public Properties "

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal Value As Integer)
                _ID = value
            End Set
        End Property

        Public Property SortOrder() As Integer
            Get
                Return _SortOrder
            End Get
            Set(ByVal Value As Integer)
                _SortOrder = value
            End Set
        End Property

        Public Property ItemContent() As String
            Get
                Return _ItemContent
            End Get
            Set(ByVal value As String)
                _ItemContent = value
            End Set
        End Property

        Public Property BlockID() As Integer
            Get
                Return _BlockID
            End Get
            Set(ByVal Value As Integer)
                _BlockID = value
            End Set
        End Property

#End Region

#Region " Public Constructors "

        ''' <summary>
        ''' The defaults give an item with no ID and no block (both 0), empty text rather than
        ''' Nothing, and sort order 1.
        ''' </summary>
        Public Sub New()
            _BlockID = 0
            _ID = 0
            _ItemContent = ""
            _SortOrder = 1

        End Sub

        'Overload constructor copying an existing block item.
        Public Sub New(ByVal hbi As HomepageBlockItem)
            ' The four values are copied through the source's properties, so a Nothing argument
            ' throws NullReferenceException. The text string is shared between the two items,
            ' which is harmless because strings are immutable.
            _BlockID = hbi.BlockID
            _ID = hbi.ID
            _ItemContent = hbi.ItemContent
            _SortOrder = hbi.SortOrder
        End Sub
#End Region


    End Class

End Namespace
