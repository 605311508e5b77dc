' Renders a category menu as nested HTML lists inside a titled box, for the category named in the
' request or else the last one stored in the session. On each render GenerateCategoryTree builds
' the ancestor trail of that category, then LoadRoots lists the visible root categories. Under the
' root that starts the trail, DrawTrail and DrawTrailLevel nest one list per ancestor down to the
' parent, where LoadPeersAndChildren lists the current category's siblings and LoadChildren its
' children. The markup is built in one StringBuilder and placed in a label.
Imports System.ComponentModel
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UIControls

	<ToolboxData("<{0}:CategoryList2 runat=server></{0}:CategoryList2>")> Public Class CategoryList2
		Inherits WebControls.CompositeControl

#Region " UI Components "

		Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
		Protected WithEvents lblCategories As System.Web.UI.WebControls.Label

#End Region

		<Bindable(True), Category("Behavior")> _
		Property Title() As String
			Get
				' EnsureChildControls builds the labels first; without it lblTitle could be
				' Nothing, and a later CreateChildControls would replace the label and drop the
				' value set here.
				EnsureChildControls()
				Return lblTitle.Text
			End Get
			Set(ByVal value As String)
				EnsureChildControls()
				lblTitle.Text = value
			End Set
		End Property

		<Bindable(True), Category("Behavior")> Property ShowHomeLink() As Boolean
			Get
				' Kept in ViewState so it survives postbacks; when never set it reads as False.
				If Me.ViewState("ShowHomeLink") Is Nothing Then Return False
				Return CBool(Me.ViewState("ShowHomeLink"))
			End Get
			Set(ByVal Value As Boolean)
				Me.ViewState("ShowHomeLink") = Value
			End Set
		End Property

		Protected Overrides Sub CreateChildControls()
			lblTitle = New Label
			lblTitle.Text = Content.SiteTerms.GetTerm("Categories")
			lblCategories = New Label
			Controls.Add(lblTitle)
			Controls.Add(lblCategories)
		End Sub

		Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
			GenerateCategoryTree()
			output.Write("<div class=""CategoryList"">")
			output.Write("<h4>")
			lblTitle.RenderControl(output)
			output.Write("</h4>")
			output.Write("<div class=""CategoryListContent"">")
			lblCategories.RenderControl(output)
			output.Write("</div>")
			output.Write("</div>")
		End Sub

		Private Sub GenerateCategoryTree()
			Dim CategoryID As Integer = 0
			If Not System.Web.HttpContext.Current.Request.Params("categoryID") Is Nothing Then
				' A value that does not parse leaves CategoryID at 0.
				Integer.TryParse(System.Web.HttpContext.Current.Request.Params("CategoryID"), CategoryID)
			ElseIf Not System.Web.HttpContext.Current Is Nothing Then
				If Not System.Web.HttpContext.Current.Session("LastCategoryID") Is Nothing Then
					Try
						CategoryID = CInt(System.Web.HttpContext.Current.Session("LastCategoryID"))
					Catch ex As Exception
						EventLog.LogEvent(ex)
					End Try
				End If
			End If
			' Negative IDs are treated as 0, the same ID LoadRoots uses to fetch root categories.
			If CategoryID < 0 Then
				CategoryID = 0
			End If
			Dim sb As New StringBuilder
			Dim trail As New ArrayList
			LoadTrail(trail, CategoryID)
			LoadRoots(trail, CategoryID, sb)
			Me.lblCategories.Text = sb.ToString
		End Sub

		Private Sub StripHidden(ByRef dt As DataTable)
			Try
				Dim i As Int32
				For i = 0 To dt.Rows.Count - 1
					' Rows flagged Hidden = 1 are deleted, and AcceptChanges then commits the
					' deletions so later loops over Rows see only visible categories. On any error
					' it is logged and the table is left as it stands.
					If dt.Rows(i).Item("Hidden") = 1 Then
						dt.Rows(i).Delete()
					End If
				Next
				dt.AcceptChanges()
			Catch ex As Exception
				EventLog.LogEvent(ex)
			End Try
		End Sub

		Private Sub LoadTrail(ByRef trail As ArrayList, ByVal categoryID As Integer)
			' Walks up the parent chain, inserting each category at the front so the trail runs
			' root first: category 7 with parent 3, whose parent is 0, yields [3, 7]. An ID with
			' no category leaves the trail unchanged.
			Dim c As Catalog.Category = CatalogServices.Categories.GetCategory(categoryID)
			If Not c Is Nothing Then
				trail.Insert(0, c)
				If c.ParentID > 0 Then
					LoadTrail(trail, c.ParentID)
				End If
			End If
			c = Nothing
		End Sub

		Private Sub LoadRoots(ByRef trail As ArrayList, ByVal categoryID As Integer, ByRef sb As StringBuilder)
			' Load the root categories
			Dim dt As DataTable
			dt = CatalogServices.Categories.ListChildCategories(0)
			If Not dt Is Nothing Then
				StripHidden(dt)
			End If
			If Not dt Is Nothing Then
				sb.Append("<ul>")
				Dim i As Integer
				' The Home link comes first in the list when the site setting enables it.
				If WebAppSettings.ShowHomeLinkInCategoryTree Then
					sb.Append("<li><span class=""OtherCategory""><a href=""" & WebAppSettings.SiteStandardRoot & """>" & Content.SiteTerms.GetTerm("Home") & "</a></span></li>")
				End If
				For i = 0 To dt.Rows.Count - 1
					' The current category, when it is a root, is marked and its children listed
					' beneath it.
					If dt.Rows(i).Item("id") = categoryID Then
						sb.Append("<li><span class=""CurrentCategory"">")
						sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(dt.Rows(i).Item("id"), dt.Rows(i).Item("name"), dt.Rows(i).Item("CustomPageOn"), dt.Rows(i).Item("CustomPageURL"), dt.Rows(i).Item("CustomPageNewWindow")))
						sb.Append("</span>")
						LoadChildren(trail, categoryID, sb)
						sb.Append("</li>")
					Else
						sb.Append("<li><span class=""OtherCategory"">")
						sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(dt.Rows(i).Item("id"), dt.Rows(i).Item("name"), dt.Rows(i).Item("CustomPageOn"), dt.Rows(i).Item("CustomPageURL"), dt.Rows(i).Item("CustomPageNewWindow")))
						sb.Append("</span>")
						' A trail of two or more means the current category lies below a root;
						' only the root that starts the trail gets the expanded path.
						If trail.Count > 1 Then
							If dt.Rows(i).Item("id") = CType(trail.Item(0), Catalog.Category).ID Then
								DrawTrail(trail, categoryID, sb)
							End If
						End If
						sb.Append("</li>")
					End If
				Next
				sb.Append("</ul>")
			End If
		End Sub

		Private Sub LoadChildren(ByRef trail As ArrayList, ByVal categoryID As Integer, ByRef sb As StringBuilder)
			Dim dt As DataTable
			dt = CatalogServices.Categories.ListChildCategories(categoryID)
			' The row count is checked before hidden rows are stripped, so a category whose
			' children are all hidden still emits an empty list.
			If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
				StripHidden(dt)
				sb.Append("<ul>")
				Dim i As Integer
				For i = 0 To dt.Rows.Count - 1
					sb.Append("<li><span class=""SubCategory"">")
					sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(dt.Rows(i).Item("id"), dt.Rows(i).Item("name"), dt.Rows(i).Item("CustomPageOn"), dt.Rows(i).Item("CustomPageURL"), dt.Rows(i).Item("CustomPageNewWindow")))
					sb.Append("</span></li>")
				Next
				sb.Append("</ul>")
			End If
		End Sub

		Private Sub LoadPeersAndChildren(ByRef trail As ArrayList, ByVal categoryID As Integer, ByRef sb As StringBuilder)
			' Load the peers and children
			Dim c As Catalog.Category = CatalogServices.Categories.GetCategory(categoryID)
			Dim dt As DataTable
			' Listing the children of the current category's parent gives the category and its
			' siblings.
			dt = CatalogServices.Categories.ListChildCategories(c.ParentID)
			If Not dt Is Nothing Then
				StripHidden(dt)
				sb.Append("<ul>")
				Dim i As Integer
				For i = 0 To dt.Rows.Count - 1
					If dt.Rows(i).Item("id") = categoryID Then
						sb.Append("<li><span class=""CurrentCategory"">")
						sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(dt.Rows(i).Item("id"), dt.Rows(i).Item("name"), dt.Rows(i).Item("CustomPageOn"), dt.Rows(i).Item("CustomPageURL"), dt.Rows(i).Item("CustomPageNewWindow")))
						sb.Append("</span>")
						LoadChildren(trail, categoryID, sb)
						sb.Append("</li>")
					Else
						sb.Append("<li><span class=""OtherCategory"">")
						sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(dt.Rows(i).Item("id"), dt.Rows(i).Item("name"), dt.Rows(i).Item("CustomPageOn"), dt.Rows(i).Item("CustomPageURL"), dt.Rows(i).Item("CustomPageNewWindow")))
						sb.Append("</span></li>")
					End If
				Next
				sb.Append("</ul>")
			End If
		End Sub

		Private Sub DrawTrail(ByRef trail As ArrayList, ByVal categoryID As Integer, ByRef sb As StringBuilder)
			' With two entries the root is the current category's parent, so its siblings go
			' straight under the root; deeper trails nest ancestor levels first.
			If trail.Count < 3 Then
				LoadPeersAndChildren(trail, categoryID, sb)
			Else
				DrawTrailLevel(trail, categoryID, sb, 1)
			End If
		End Sub

		Private Sub DrawTrailLevel(ByRef trail As ArrayList, ByVal categoryID As Integer, ByRef sb As StringBuilder, ByVal level As Integer)
			' Each level from 1 to Count - 2 opens a nested list for that ancestor; e.g. trail [A,
			' B, C, D] renders B, then C, and under C lists D's siblings with D marked current and
			' its children below it.
			If level <= (trail.Count - 2) Then
				sb.Append("<ul>")
				sb.Append("<li><span class=""OtherCategory"">")
				sb.Append(CatalogServices.Categories.GenerateCategoryLinkTagByCategory(CType(trail.Item(level), Catalog.Category)))
				sb.Append("</span>")
				If level = (trail.Count - 2) Then
					LoadPeersAndChildren(trail, categoryID, sb)
				ElseIf level < (trail.Count - 2) Then
					DrawTrailLevel(trail, categoryID, sb, level + 1)
				End If
				sb.Append("</li>")
				sb.Append("</ul>")
			End If
		End Sub

	End Class

End Namespace
