' Represents a tax class with an ID and a display name, each instance holding its own
' DataFunctions for its database calls. Load fills the fields from an existing row, Save inserts a
' new record and takes the ID returned by the data layer, and Update writes the current name back
' under the existing ID. An ID of -1 marks an instance not yet loaded or saved.
Imports TorriTra.IXNOTRO.DataLayer

Namespace Taxes
    ''' <summary>
    ''' A named tax class that is loaded from and saved to the database.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Taxes/TaxClass")> _
    Public Class TaxClass

#Region " Class Level Declarations "
        Private _Data As DataFunctions
        Private _ID As Integer
        Private _DisplayName As String
#End Region

#Region " Public Properties "
        Public ReadOnly Property ID() As Integer
            Get
                Return _ID
            End Get
        End Property
        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property
#End Region

#Region " Constructors "
        Public Sub New()
            Clear()
            ' DATA -------------------------------
            _Data = New DataFunctions(WebAppSettings.ConnectionString)
            ' ------------------------------------
        End Sub

        ''' <summary>
        ''' Resets to the unsaved state: ID -1 and an empty name.
        ''' </summary>
        Private Sub Clear()
            _ID = -1
            _DisplayName = ""
        End Sub

        ''' <summary>
        ''' If no row exists for taxID, the object stays cleared with ID -1, since Load's False
        ''' result is ignored here.
        ''' </summary>
        Public Sub New(ByVal taxID As Integer)
            Clear()

            ' DATA --------------------------------
            _Data = New DataFunctions(WebAppSettings.ConnectionString)
            ' -------------------------------------

            Load(taxID)
        End Sub
#End Region

#Region " Methods "

        Public Function Load(ByVal taxID As Integer) As Boolean
            Dim dt As DataTable = _Data.TaxClass_Load(taxID)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Clear runs only once a row is found, so a failed Load leaves the previous ID
                    ' and name in place.
                    Clear()
                    _ID = taxID
                    _DisplayName = dt.Rows(0).Item("DisplayName")
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

        Public Function Update() As Boolean
            ' Uses the current _ID as is; on an instance never loaded or saved that is -1.
            Return _Data.TaxClass_Update(_ID, _DisplayName)
        End Function

        Public Function Save() As Boolean
            Dim newID As Integer = _Data.TaxClass_Save(_DisplayName)
            ' A returned ID of zero or less counts as failure and leaves _ID unchanged.
            If newID > 0 Then
                _ID = newID
                Return True
            End If
            Return False
        End Function

#End Region

    End Class
End Namespace
