' Renders a category navigation menu as nested <ul> lists inside a CategoryList div, headed by a
' title label. On each render, GenerateCategoryTree reads CategoryID from the request and asks
' CatalogServices.Categories.ListNeighborCategories for a DataSet. It then removes rows flagged
' Hidden with StripHidden and writes the resulting markup into the lblCategories label, which
' Render then emits. The DataSet is read as three tables. When table 0 has rows, each becomes a
' top item with table 1 nested beneath it; otherwise table 1 is the top level. The table 1 row
' whose ID equals the current category is marked CurrentCategory and gets table 2's rows as
' SubCategory children.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Text
Imports TorriTra.WebControls
Imports TorriTra.IXNOTRO.Core.Content
Imports TorriTra.IXNOTRO.Core.Catalog

Namespace UIControls
    ''' <summary>
    ''' ToolboxData sets the tag the designer inserts, with {0} replaced by the registered tag
    ''' prefix.
    ''' </summary>
    <ToolboxData("<{0}:CategoryList runat=server></{0}:CategoryList>")> _
    Public Class CategoryList
        Inherits WebControls.CompositeControl
#Region " Property Declarations "

        ''' <summary>
        ''' Both labels are created only in CreateChildControls, so Title calls EnsureChildControls
        ''' before it touches lblTitle.
        ''' </summary>
        Protected WithEvents lblTitle As Label
        Protected WithEvents lblCategories As Label

        <Bindable(True), Category("Behavior")> _
        Public Property Title() As String
            Get
                ' EnsureChildControls runs CreateChildControls if it has not yet run. So a Title
                ' set early overrides the default "Categories" term rather than being replaced by
                ' it.
                EnsureChildControls()
                Return lblTitle.Text
            End Get
            Set(ByVal Value As String)
                EnsureChildControls()
                lblTitle.Text = Value
            End Set
        End Property

        <Bindable(True), Category("Behavior")> _
        Public Property ShowHomeLink() As Boolean
            Get
                ' The value is kept in ViewState so it survives postbacks, and it is False until
                ' set.
                If (Me.ViewState("ShowHomeLink") Is Nothing) Then
                    Return False
                Else
                    Return CType(Me.ViewState("ShowHomeLink"), Boolean)
                End If
            End Get
            Set(ByVal Value As Boolean)
                Me.ViewState("ShowHomeLink") = Value
            End Set
        End Property
#End Region

#Region " Control Methods "
        Protected Overrides Sub CreateChildControls()
            lblTitle = New Label
            ' The default title comes from the site's term list, and Title replaces it.
            lblTitle.Text = SiteTerms.GetTerm("Categories")
            lblCategories = New Label
            Controls.Add(lblTitle)
            Controls.Add(lblCategories)
        End Sub

        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
            ' The tree is rebuilt on every render from the current request, not at an earlier
            ' stage of the page.
            GenerateCategoryTree()

            ' The labels are rendered by hand inside this wrapper markup, so the title text sits
            ' inside <h4> and the list sits inside the CategoryListContent div.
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
            Dim currentCat As Integer = 0
            ' Request.Params searches query string, form, cookies and server variables, and its
            ' key lookup ignores case. A non-numeric value is treated the same as no CategoryID.
            If Not System.Web.HttpContext.Current.Request.Params("categoryID") Is Nothing Then
                Integer.TryParse(System.Web.HttpContext.Current.Request.Params("CategoryID"), currentCat)
            End If
            ' A negative ID such as -5 is clamped to 0, the same value used when no ID is given.
            If currentCat < 0 Then currentCat = 0
            Dim ds As DataSet
            Dim sb As StringBuilder = New StringBuilder
            Dim k As Integer

            ' ListNeighborCategories is expected to return at least three tables, and the checks
            ' below guard each table index before StripHidden runs and before the tree is built.
            ds = CatalogServices.Categories.ListNeighborCategories(currentCat)

            ' Hidden rows are dropped from every table before any HTML is built, so hidden
            ' categories appear at no level of the menu.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                StripHidden(ds.Tables(0))
            End If
            If Not ds Is Nothing AndAlso ds.Tables.Count > 1 Then
                StripHidden(ds.Tables(1))
            End If
            If Not ds Is Nothing AndAlso ds.Tables.Count > 2 Then StripHidden(ds.Tables(2))


            If Not ds Is Nothing Then
                ' With fewer than three tables, only a log entry is written and sb stays empty, so
                ' the label renders nothing. The same empty result follows when ds is Nothing.
                If ds.Tables.Count < 3 Then
                    EventLog.LogEvent("CateogyrList Control", "Neighbor category procedure returned less than 3 tables!")
                ElseIf ds.Tables(0).Rows.Count < 1 Then

                    ' Table 0 has no rows here, so table 1 forms the top level of the list.
                    sb.Append("<ul>")
                    ' The Home item depends on the site-wide
                    ' WebAppSettings.ShowHomeLinkInCategoryTree setting, which is read on every
                    ' render.
                    If WebAppSettings.ShowHomeLinkInCategoryTree Then
                        sb.Append("<li><span class=""OtherCategory""><a href=""" & WebAppSettings.SiteStandardRoot & """>" & SiteTerms.GetTerm("Home") & "</a></span></li>")
                    End If
                    For k = 0 To ds.Tables(1).Rows.Count - 1

                        ' Item("ID") and Item("id") reach the same column because DataRow column
                        ' lookup falls back to a case-insensitive match. The Object value is
                        ' compared with currentCat by late binding.
                        If ds.Tables(1).Rows(k).Item("ID") = currentCat Then
                            sb.Append("<li><span class=""CurrentCategory"">")
                            ' GenerateCategoryLinkTag builds the anchor from the row's id, name
                            ' and three custom page columns, so every table read here must carry
                            ' all five columns.
                            sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(1).Rows(k).Item("id")), _
                                                                    CStr(ds.Tables(1).Rows(k).Item("name")), _
                                                                    CInt(ds.Tables(1).Rows(k).Item("CustomPageOn")), _
                                                                    CStr(ds.Tables(1).Rows(k).Item("CustomPageURL")), _
                                                                    CInt(ds.Tables(1).Rows(k).Item("CustomPageNewWindow"))))
                            sb.Append("</span>")
                            ' Table 2's rows are nested only under the row that matches the
                            ' current category, and an empty table 2 adds no inner <ul>.
                            If ds.Tables(2).Rows.Count > 0 Then
                                sb.Append("<ul>")
                                Dim sc As Integer
                                For sc = 0 To ds.Tables(2).Rows.Count - 1
                                    sb.Append("<li><span class=""SubCategory"">")
                                    sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(2).Rows(sc).Item("id")), _
                                                                            CStr(ds.Tables(2).Rows(sc).Item("name")), _
                                                                            CInt(ds.Tables(2).Rows(sc).Item("CustomPageOn")), _
                                                                            CStr(ds.Tables(2).Rows(sc).Item("CustomPageURL")), _
                                                                            CInt(ds.Tables(2).Rows(sc).Item("CustomPageNewWindow"))))
                                    sb.Append("</span></li>")
                                Next
                                sb.Append("</ul>")
                            End If

                            sb.Append("</li>")

                        Else
                            sb.Append("<li><span class=""OtherCategory"">")
                            sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(1).Rows(k).Item("id")), _
                                                                    CStr(ds.Tables(1).Rows(k).Item("name")), _
                                                                    CInt(ds.Tables(1).Rows(k).Item("CustomPageOn")), _
                                                                    CStr(ds.Tables(1).Rows(k).Item("CustomPageURL")), _
                                                                    CInt(ds.Tables(1).Rows(k).Item("CustomPageNewWindow"))))
                            sb.Append("</span></li>")
                        End If
                    Next
                    sb.Append("</ul>")
                Else
                    ' Table 0 has rows here, so each becomes a top item and the whole of table 1
                    ' is repeated beneath every one. For example, 2 rows in table 0 and 4 in table
                    ' 1 give 8 second-level items, with the current category marked under each.
                    sb.Append("<ul>")
                    If WebAppSettings.ShowHomeLinkInCategoryTree Then
                        sb.Append("<li><span class=""OtherCategory""><a href=""" & WebAppSettings.SiteStandardRoot & """>" & SiteTerms.GetTerm("Home") & "</a></span></li>")
                    End If

                    Dim i As Integer
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        sb.Append("<li><span class=""OtherCategory"">")
                        sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(0).Rows(i).Item("id")), _
                                                                CStr(ds.Tables(0).Rows(i).Item("name")), _
                                                                CInt(ds.Tables(0).Rows(i).Item("CustomPageOn")), _
                                                                CStr(ds.Tables(0).Rows(i).Item("CustomPageURL")), _
                                                                CInt(ds.Tables(0).Rows(i).Item("CustomPageNewWindow"))))
                        sb.Append("</span>")

                        sb.Append("<ul>")
                        Dim j As Integer
                        For j = 0 To ds.Tables(1).Rows.Count - 1
                            ' This applies the same match and subcategory nesting as the flat case
                            ' above, inside each table 0 item.
                            If ds.Tables(1).Rows(j).Item("ID") = currentCat Then
                                sb.Append("<li><span class=""CurrentCategory"">")
                                sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(1).Rows(j).Item("id")), _
                                                                        CStr(ds.Tables(1).Rows(j).Item("name")), _
                                                                        CInt(ds.Tables(1).Rows(j).Item("CustomPageOn")), _
                                                                        CStr(ds.Tables(1).Rows(j).Item("CustomPageURL")), _
                                                                        CInt(ds.Tables(1).Rows(j).Item("CustomPageNewWindow"))))
                                sb.Append("</span>")
                                If ds.Tables(2).Rows.Count > 0 Then
                                    sb.Append("<ul>")
                                    Dim sc As Integer
                                    For sc = 0 To ds.Tables(2).Rows.Count - 1
                                        sb.Append("<li><span class=""SubCategory"">")
                                        sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(2).Rows(sc).Item("id")), _
                                                                                CStr(ds.Tables(2).Rows(sc).Item("name")), _
                                                                                CInt(ds.Tables(2).Rows(sc).Item("CustomPageOn")), _
                                                                                CStr(ds.Tables(2).Rows(sc).Item("CustomPageURL")), _
                                                                                CInt(ds.Tables(2).Rows(sc).Item("CustomPageNewWindow"))))
                                        sb.Append("</span></li>")
                                    Next
                                    sb.Append("</ul>")
                                End If
                                sb.Append("</li>")
                            Else
                                sb.Append("<li><span class=""OtherCategory"">")
                                sb.Append(CatalogServices.Categories.GenerateCategoryLinkTag(CInt(ds.Tables(1).Rows(j).Item("id")), _
                                                                        CStr(ds.Tables(1).Rows(j).Item("name")), _
                                                                        CInt(ds.Tables(1).Rows(j).Item("CustomPageOn")), _
                                                                        CStr(ds.Tables(1).Rows(j).Item("CustomPageURL")), _
                                                                        CInt(ds.Tables(1).Rows(j).Item("CustomPageNewWindow"))))
                                sb.Append("</span></li>")
                            End If
                        Next

                        ' Each table 0 item always gets an inner <ul>, even when table 1 is empty.
                        sb.Append("</ul>")

                        sb.Append("</li>")

                    Next
                    sb.Append("</ul>")
                End If
            End If

            ' The label's text is replaced on each call; when no branch built any markup, it
            ' becomes an empty string.
            Me.lblCategories.Text = sb.ToString

            ' Be a good dot.netizen, cleanup the dataset after you're done.
            ds = Nothing
            sb = Nothing
        End Sub

        ''' <summary>
        ''' Deletes the rows whose Hidden column is 1 from one table. Delete only marks an Unchanged
        ''' or Modified row as Deleted and leaves it in Rows, which keeps the forward index in step.
        ''' AcceptChanges then takes the marked rows out.
        ''' </summary>
        Private Sub StripHidden(ByRef dt As DataTable)
            Dim i As Integer
            Try
                For i = 0 To dt.Rows.Count - 1
                    If dt.Rows(i)("Hidden") = 1 Then
                        dt.Rows(i).Delete()
                    End If
                Next
                ' AcceptChanges commits every pending change in the table, not only these
                ' deletions.
                dt.AcceptChanges()
            Catch ex As Exception
                ' Any exception, such as one raised by a missing Hidden column, is logged and
                ' stops the loop before AcceptChanges runs.
                EventLog.LogEvent(ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
