' Holds one custom content page (name, content, menu name and top and bottom menu flags) and moves
' it to and from the database through a DataFunctions instance built from the application
' connection string. Two shared helpers find or remove the page's image file under
' images\CustomMenu in the web application's physical folder. Constructing with an id loads the
' row at once. The parameterless constructor leaves ID at -1 until Save stores the id the database
' assigns. Update writes back under the current ID, so a Load or Save must come first.
Imports System.Xml.Serialization
Imports TorriTra.IXNOTRO.DataLayer
Imports System.Xml.Schema
Imports System.IO
Imports System.Web



Namespace Content
<XmlTypeAttribute(Namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Content/CustomPage")> _
<Serializable()> _
Public Class CustomPage

    Private _data As DataFunctions
    ''' <summary>
    ''' -1 marks a page that has been neither loaded nor saved; Load or Save replaces it with a real
    ''' database id.
    ''' </summary>
    Private iID As Integer = -1
    Private sName As String = ""
    Private sContent As String = ""
    Public sMenuName As String = ""
    ''' <summary>
    ''' The menu flags are kept as integers, passed to the data layer as integers by Save and as
    ''' strings by Update.
    ''' </summary>
    Private iShowInTopMenu As Integer = 0
    Private iShowInBottomMenu As Integer = 0

    Public ReadOnly Property ID() As Integer
        Get
            Return iID
        End Get
    End Property

    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return sContent
        End Get
        Set(ByVal Value As String)
            sContent = Value
        End Set
    End Property

    Public Property MenuName() As String
        Get
            Return sMenuName
        End Get
        Set(ByVal Value As String)
            sMenuName = Value
        End Set
    End Property

    Public Property ShowInTopMenu() As Integer
        Get
            Return iShowInTopMenu
        End Get
        Set(ByVal Value As Integer)
            iShowInTopMenu = Value
        End Set
    End Property

    Public Property ShowInBottomMenu() As Integer
        Get
            Return iShowInBottomMenu
        End Get
        Set(ByVal Value As Integer)
            iShowInBottomMenu = Value
        End Set
    End Property

    Sub New()
        Me._data = New DataFunctions(WebAppSettings.ConnectionString)
    End Sub

    ''' <summary>
    ''' If no row comes back for the id, this throws ArgumentException rather than returning an
    ''' object left at its defaults.
    ''' </summary>
    Sub New(ByVal id As Integer)
        Me._data = New DataFunctions(WebAppSettings.ConnectionString)
        If Not Load(id) Then
            Throw New ArgumentException("Couldn't Load Custom Page " & id)
        End If
    End Sub

    ''' <summary>
    ''' Only the first returned row is read. When the table is Nothing or empty, the fields stay
    ''' unchanged and False is returned. Every column is cast directly, so each one must hold a
    ''' non-null value.
    ''' </summary>
    Public Function Load(ByVal thisID As String) As Boolean
        Dim l_return As Boolean = False

        Dim dt As DataTable = Me._data.CustomPage_Load(thisID)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            With dt.Rows(0)
                iID = CType(.Item("id"), Integer)
                sName = CStr(.Item("name"))
                sContent = CStr(.Item("content"))
                sMenuName = CStr(.Item("menuname"))
                iShowInTopMenu = CType(.Item("ShowInTopMenu"), Integer)
                iShowInBottomMenu = CType(.Item("ShowInBottomMenu"), Integer)

            End With
            l_return = True
        End If
        Return l_return
    End Function

    ''' <summary>
    ''' The current ID goes with the update, so an object that was never loaded or saved sends "-1".
    ''' </summary>
    Public Function Update() As Boolean
        Return Me._data.CustomPage_Update(iID.ToString, sName, sMenuName, sContent, CStr(iShowInTopMenu), CStr(iShowInBottomMenu))
    End Function

    ''' <summary>
    ''' Any id below 1 from the data layer counts as a failure and throws. Otherwise the new id is
    ''' kept so that later Update calls target the inserted row.
    ''' </summary>
    Public Function Save() As Boolean
        Dim newID As Integer = -1
        newID = Me._data.CustomPage_Save(sName, sMenuName, sContent, iShowInTopMenu, iShowInBottomMenu)
        If newID < 1 Then
            Throw New ArgumentException("Couldn't Save New Custom Page!")
        Else
            iID = newID
        End If
        Return newID
    End Function

    ''' <summary>
    ''' Deletes by the id passed in, not by this object's ID, so any page can be removed through any
    ''' instance.
    ''' </summary>
    Public Function DeleteCustomPage(ByVal thisID As Integer) As Boolean
        Return Me._data.CustomPage_Delete(thisID.ToString)
    End Function

    Public Function GetAllToDataTable() As DataTable
        Return Me._data.CustomPage_GetAll()
    End Function


    ''' <summary>
    ''' Get image URL based on ID, or empty string when not found.
    ''' </summary>
    ''' <param name="pageID">Page ID</param>
    ''' <returns>Image URL.</returns>
    ''' <remarks>Images are saved in the format of images/CustomMenu + PageID + .ext.</remarks>
    Public Shared Function GetCustomPageImageURL(ByVal pageID As String) As String
        Dim fullImagePath As String
        ' This needs a current HTTP request. For example, "C:\site" becomes
        ' "C:\site\images\CustomMenu", and page 7 then gives "C:\site\images\CustomMenu7.jpg".
        Dim imagePath As String = HttpContext.Current.Request.PhysicalApplicationPath
        If Not imagePath.EndsWith("\") Then imagePath += "\"
        imagePath += "images\CustomMenu"

        Dim fullImagePathJ As String = imagePath & pageID & ".jpg"
        fullImagePath = imagePath & pageID & ".gif"
        Dim fullImagePathP As String = imagePath & pageID & ".png"
        Dim imageURL, fullImagePathS As String
        Dim fullImagePathF As String = imagePath & pageID & ".swf"
        fullImagePathS = imagePath & pageID & ".svg"
        imageURL = ""
        ' The checks run in the order svg, swf, png, gif, jpg, and each hit overwrites the one
        ' before, so later formats win. If both 7.png and 7.jpg exist, the result is
        ' "images/CustomMenu7.jpg".
        If IO.File.Exists(fullImagePathS) Then
            imageURL = "images/CustomMenu" & pageID & ".svg"
        End If

        If IO.File.Exists(fullImagePathF) Then
            imageURL = "images/CustomMenu" & pageID & ".swf"
        End If

        If IO.File.Exists(fullImagePathP) Then
            imageURL = "images/CustomMenu" & pageID & ".png"
        End If

        If IO.File.Exists(fullImagePath) Then
            imageURL = "images/CustomMenu" & pageID & ".gif"
        End If

        If IO.File.Exists(fullImagePathJ) Then
            imageURL = "images/CustomMenu" & pageID & ".jpg"
        End If
        ' The result is a relative URL with forward slashes, or an empty string when no file
        ' matches.
        Return imageURL
    End Function

    ''' <summary>
    ''' Delete custom page images by page ID.
    ''' </summary>
    ''' <param name="pageID">Page ID</param>
    ''' <returns>True after the existing image files have been deleted.</returns>
    ''' <remarks>Images are saved in the format of images\CustomMenu + PageID + .ext.</remarks>
    Public Shared Function DeleteCustomPageImage(ByVal pageID As String) As Boolean
        Dim fullImagePath As String
        Dim imagePath As String = HttpContext.Current.Request.PhysicalApplicationPath
        If Not imagePath.EndsWith("\") Then imagePath += "\"
        ' The page id is appended here, so each file path below only adds its extension.
        imagePath += "images\CustomMenu" & pageID
        Dim fullImagePathJ As String = imagePath & ".jpg"
        fullImagePath = imagePath & ".gif"
        Dim fullImagePathP As String = imagePath & ".png"
        Dim fullImagePathS As String
        Dim fullImagePathF As String = imagePath & ".swf"
        fullImagePathS = imagePath & ".svg"
        ' Each extension is checked and deleted on its own, so every matching file is removed, not
        ' just the one GetCustomPageImageURL would pick.
        If IO.File.Exists(fullImagePathS) Then
            IO.File.Delete(fullImagePathS)
        End If

        If IO.File.Exists(fullImagePathF) Then
            IO.File.Delete(fullImagePathF)
        End If

        If IO.File.Exists(fullImagePathP) Then
            IO.File.Delete(fullImagePathP)
        End If

        If IO.File.Exists(fullImagePath) Then
            IO.File.Delete(fullImagePath)
        End If

        If IO.File.Exists(fullImagePathJ) Then
            IO.File.Delete(fullImagePathJ)
        End If

        ' True is returned whether or not any file existed; an error from File.Delete surfaces as
        ' an exception instead.
        Return True
    End Function

End Class
End Namespace
