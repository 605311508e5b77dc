' Holds an ordered list of Address objects and converts it to and from XML with an AddressBook
' root, where each entry is written by Address itself. ToXml wraps ToXmlString in a full indented
' document. FromXml reverses this by clearing the list and adding back each parsed Address. Data
' binding goes through IBindingList: editing, adding and removing are allowed, but sorting,
' searching and indexing throw NotSupportedException. Failures in either XML direction are logged
' through EventLog rather than thrown to the caller.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.IO
Imports TorriTra.IXNOTRO.DataLayer
Imports TorriTra.IXNOTRO.Interfaces

Namespace Contacts

#Region " AddressCollection "
    ''' <summary>
    ''' Serializable plus an XML type namespace mark the class for framework serialization; the
    ''' handwritten ToXml and FromXml below write and read elements without that namespace.
    ''' </summary>
    <Serializable(), System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.shopvendor.example/ixnotro2004/schemas/2004/05/17/Contacts/AddressCollection")> _
    Public Class AddressCollection
        Inherits CollectionBase
        Implements System.ComponentModel.IBindingList

#Region " Properties Collection "

        Default Public Property Item(ByVal index As Integer) As Address
            Get
                ' Only the upper bound is tested here: with three addresses, index 3 fails this
                ' check and raises IndexOutOfRangeException, while 0 to 2 cast the stored object
                ' back to Address.
                If index <= List.Count - 1 Then
                    Return CType(List(index), Address)
                Else
                    Throw New IndexOutOfRangeException
                End If
            End Get
            Set(ByVal Value As Address)
                ' The setter does no bounds check of its own and relies on the underlying list to
                ' reject a bad index.
                List(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Add, Insert and Remove go through CollectionBase.List, so the base class's OnInsert and
        ''' OnRemove hooks run for each change.
        ''' </summary>
        Public Overridable Sub Add(ByVal a As Address)
            List.Add(a)
        End Sub

        Public Overridable Sub Insert(ByVal index As Integer, ByVal a As Address)
            List.Insert(index, a)
        End Sub

        Public Overridable Sub Remove(ByVal a As Address)
            List.Remove(a)
        End Sub

#End Region

#Region " Address Collection Methods "

        <Obsolete()> _
        Public Function GetAddressByID(ByVal addressID As Integer) As Address
            Dim myAddress As Address

            Return myAddress
        End Function

        <Obsolete()> _
        Public Overridable Sub Save()

        End Sub

#End Region

#Region " Serialization Methods "

        '
        '   ToXml() As String
        '
        '       The properties in this class are Xml Serialized into String output.  
        Public Overridable Function ToXml() As String
            ' Stays empty if any step of writing fails, so callers get an empty string rather than
            ' an exception.
            Dim returnValue As String = String.Empty

            Try
                Dim objStringWriter As New StringWriter
                Dim objXmlTextWriter As New XmlTextWriter(objStringWriter)
                objXmlTextWriter.Formatting = Formatting.Indented
                objXmlTextWriter.Indentation = 3
                ' The XML declaration comes before the root, so the result is a whole document
                ' that XmlDocument.LoadXml in FromXml can parse.
                objXmlTextWriter.WriteStartDocument()
                Me.ToXmlString(objXmlTextWriter)
                objXmlTextWriter.WriteEndDocument()
                objXmlTextWriter.Flush()
                objXmlTextWriter.Close()
                ' The text is read only after the writer is flushed and closed, so all buffered
                ' output is included.
                returnValue = objStringWriter.GetStringBuilder.ToString
                objStringWriter.Close()
            Catch ex As Exception
                EventLog.LogEvent(ex)
            End Try

            Return returnValue
        End Function
        '   ToXmlString( ByRef xw As XmlTextWriter )
        '
        '       The Address properties in this class are Xml Serialized.
        Public Overridable Sub ToXmlString(ByRef xw As XmlTextWriter)
            ' This root name must match the /AddressBook/Address path queried in FromXml for a
            ' round trip to work.
            xw.WriteStartElement("AddressBook")
            Dim a As Address
            For Each a In Me.List
                a.ToXmlString(xw)
            Next
            xw.WriteEndElement()
        End Sub
        '
        '
        '   FromXml()
        '
        '       Xml Deserialization 
        Public Overridable Function FromXml(ByVal x As String) As Boolean
            Dim returnValue As Boolean = False
            Try
                ' The list is emptied before parsing, so a failure partway through leaves only the
                ' addresses read up to that point and returns False.
                Me.List.Clear()
                ' Empty or whitespace-only input is valid and gives an empty collection with True.
                ' A Nothing argument throws on Trim, is caught, and gives False.
                If x.Trim.Length > 0 Then
                    Dim objNodeList As System.Xml.XmlNodeList
                    Dim objXmlDocument As New XmlDocument
                    objXmlDocument.LoadXml(x)

                    objNodeList = objXmlDocument.SelectNodes("/AddressBook/Address")

                    Dim i As Integer
                    If objNodeList IsNot Nothing Then
                        For i = 0 To objNodeList.Count - 1
                            Dim a As New Address
                            ' Each Address node is passed on as its own XML fragment. An entry
                            ' whose FromXml returns False is skipped without failing the whole
                            ' load.
                            If a.FromXml(objNodeList(i).OuterXml) Then
                                Me.List.Add(a)
                            End If
                        Next
                    End If
                End If
                returnValue = True
            Catch ex As Exception
                EventLog.LogEvent(ex)
                returnValue = False
            End Try

            Return returnValue
        End Function


#End Region

#Region " IBindingList Implmentation "
        Public Event ListChanged As System.ComponentModel.ListChangedEventHandler Implements System.ComponentModel.IBindingList.ListChanged

        Sub AddIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.AddIndex
            Throw New System.NotSupportedException()
        End Sub

        ''' <summary>
        ''' Creates a blank Address, adds it at the end and returns it, so a bound control can edit
        ''' it in place.
        ''' </summary>
        Function AddNew() As Object Implements System.ComponentModel.IBindingList.AddNew
            Dim newObject As New Address
            Me.List.Add(newObject)
            Return newObject
        End Function

        ReadOnly Property AllowEdit() As Boolean Implements System.ComponentModel.IBindingList.AllowEdit
            Get
                Return True
            End Get
        End Property

        ReadOnly Property AllowNew() As Boolean Implements System.ComponentModel.IBindingList.AllowNew
            Get
                Return True
            End Get
        End Property

        ReadOnly Property AllowRemove() As Boolean Implements System.ComponentModel.IBindingList.AllowRemove
            Get
                Return True
            End Get
        End Property

        Sub ApplySort(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection) Implements System.ComponentModel.IBindingList.ApplySort
            Throw New System.NotSupportedException()
        End Sub

        ''' <summary>
        ''' Searching and sorting are not implemented; SupportsSearching and SupportsSorting return
        ''' False, so binding code is told not to call these.
        ''' </summary>
        Function Find(ByVal [property] As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements System.ComponentModel.IBindingList.Find
            Throw New System.NotSupportedException()
        End Function

        ReadOnly Property IsSorted() As Boolean Implements System.ComponentModel.IBindingList.IsSorted
            Get
                Throw New System.NotSupportedException()
            End Get
        End Property

        Sub RemoveIndex(ByVal [property] As System.ComponentModel.PropertyDescriptor) Implements System.ComponentModel.IBindingList.RemoveIndex
            Throw New System.NotSupportedException()
        End Sub

        Sub RemoveSort() Implements System.ComponentModel.IBindingList.RemoveSort
            Throw New System.NotSupportedException()
        End Sub

        ReadOnly Property SortDirection() As System.ComponentModel.ListSortDirection Implements System.ComponentModel.IBindingList.SortDirection
            Get
                Throw New System.NotSupportedException()
            End Get
        End Property

        ReadOnly Property SortProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.IBindingList.SortProperty
            Get
                Throw New System.NotSupportedException()
            End Get
        End Property

        ReadOnly Property SupportsChangeNotification() As Boolean Implements System.ComponentModel.IBindingList.SupportsChangeNotification
            Get
                Return True
            End Get
        End Property

        ReadOnly Property SupportsSearching() As Boolean Implements System.ComponentModel.IBindingList.SupportsSearching
            Get
                Return False
            End Get
        End Property

        ReadOnly Property SupportsSorting() As Boolean Implements System.ComponentModel.IBindingList.SupportsSorting
            Get
                Return False
            End Get
        End Property
#End Region
    End Class
#End Region

End Namespace
