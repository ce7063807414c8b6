' A small stand-in for Telerik's RadGrid (Telerik.Web.UI), not Telerik's code: written from the page's calls.
' Renders a plain HTML table; rows are rebuilt from NeedDataSource on every request, paging and column filters post back.
Imports System.Globalization

Namespace Telerik.Web.UI

    <ParseChildren(True)>
    Public Class GridColumn
        Public Property UniqueName As String = ""
        Public Property HeaderText As String = ""
        Public Property DataField As String = ""
        Public Property AllowFiltering As Boolean = True
    End Class

    Public Class GridBoundColumn
        Inherits GridColumn
        Public Property DataFormatString As String = ""
    End Class

    Public Class GridTemplateColumn
        Inherits GridColumn
        <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridDataItem))>
        Public Property ItemTemplate As ITemplate
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)

        Public Function FindByUniqueName(name As String) As GridColumn
            Return Find(Function(c) c.UniqueName = name)
        End Function
    End Class

    Public Class GridFilterMenu
        Public ReadOnly Property Items As New List(Of RadMenuItem)
    End Class

    <ParseChildren(True)>
    Public Class GridTableView
        <TypeConverter(GetType(StringArrayConverter))>
        Public Property DataKeyNames As String() = {}
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property DataKeyValues As New List(Of Hashtable)
    End Class

    Public Class GridItem
        Inherits TableRow
        Implements INamingContainer, IDataItemContainer

        Public ReadOnly Property OwnerTableView As GridTableView
        Public ReadOnly Property ItemIndex As Integer
        Public ReadOnly Property DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex
        Public ReadOnly Property DataItem As Object Implements IDataItemContainer.DataItem

        Private ReadOnly Property DisplayIndex As Integer Implements IDataItemContainer.DisplayIndex
            Get
                Return ItemIndex
            End Get
        End Property

        Public Sub New(owner As GridTableView, itemIndex As Integer, dataItemIndex As Integer, dataItem As Object)
            OwnerTableView = owner : Me.ItemIndex = itemIndex : Me.DataItemIndex = dataItemIndex : Me.DataItem = dataItem
        End Sub
    End Class

    Public Class GridEditableItem
        Inherits GridItem

        Public Sub New(owner As GridTableView, itemIndex As Integer, dataItemIndex As Integer, dataItem As Object)
            MyBase.New(owner, itemIndex, dataItemIndex, dataItem)
        End Sub

        Public Function GetDataKeyValue(key As String) As Object
            Return OwnerTableView.DataKeyValues(ItemIndex)(key)
        End Function
    End Class

    Public Class GridDataItem
        Inherits GridEditableItem

        Public Sub New(owner As GridTableView, itemIndex As Integer, dataItemIndex As Integer, dataItem As Object)
            MyBase.New(owner, itemIndex, dataItemIndex, dataItem)
        End Sub

        Default Public ReadOnly Property Item(uniqueName As String) As TableCell
            Get
                Return Cells(OwnerTableView.Columns.FindIndex(Function(c) c.UniqueName = uniqueName))
            End Get
        End Property

        Protected Overrides Function OnBubbleEvent(source As Object, args As EventArgs) As Boolean
            If Not TypeOf args Is CommandEventArgs Then Return False
            RaiseBubbleEvent(Me, New GridCommandEventArgs(Me, DirectCast(args, CommandEventArgs)))
            Return True
        End Function
    End Class

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class GridItemEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As GridItem

        Public Sub New(item As GridItem)
            Me.Item = item
        End Sub
    End Class

    Public Class GridCommandEventArgs
        Inherits CommandEventArgs
        Public ReadOnly Property Item As GridItem

        Public Sub New(item As GridItem, e As CommandEventArgs)
            MyBase.New(e)
            Me.Item = item
        End Sub
    End Class

    <ParseChildren(True)>
    Public Class RadGrid
        Inherits Control
        Implements INamingContainer, IPostBackEventHandler

        Public Event NeedDataSource(sender As Object, e As GridNeedDataSourceEventArgs)
        Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)
        Public Event ItemCommand(sender As Object, e As GridCommandEventArgs)
        Public Property DataSource As Object
        Public Property AllowFilteringByColumn As Boolean
        Public Property AutoGenerateColumns As Boolean
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property MasterTableView As New GridTableView
        Public ReadOnly Property FilterMenu As New GridFilterMenu
        Private pageCount As Integer = 1

        Public Sub New()
            For Each n In "NoFilter,Contains,DoesNotContain,StartsWith,EndsWith,EqualTo,NotEqualTo,GreaterThan,LessThan,GreaterThanOrEqualTo,LessThanOrEqualTo,Between,NotBetween,IsEmpty,NotIsEmpty,IsNull,NotIsNull,Custom".Split(","c)
                FilterMenu.Items.Add(New RadMenuItem With {.Text = n})
            Next
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return MasterTableView.Columns
            End Get
        End Property

        Public Property AllowPaging As Boolean
            Get
                Return If(ViewState("ap"), False)
            End Get
            Set(v As Boolean)
                ViewState("ap") = v
            End Set
        End Property

        Public Property PageSize As Integer
            Get
                Return If(ViewState("ps"), 10)
            End Get
            Set(v As Integer)
                ViewState("ps") = v
            End Set
        End Property

        Public Property CurrentPageIndex As Integer
            Get
                Return If(ViewState("pi"), 0)
            End Get
            Set(v As Integer)
                ViewState("pi") = v
            End Set
        End Property

        ''' <summary>
        ''' Unlike Telerik's RadGrid, which raises NeedDataSource only when it needs data (first
        ''' load, paging, filtering, an explicit Rebind), this stub rebuilds its rows from
        ''' NeedDataSource on every request, and again after each paging or filter postback.
        ''' </summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Rebind()
        End Sub

        Public Sub Rebind()
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs())
            Dim src = DataSource, all As New List(Of Object)
            If TypeOf src Is IListSource Then src = DirectCast(src, IListSource).GetList()
            If src IsNot Nothing Then
                For Each o In DirectCast(src, IEnumerable)
                    If Keep(o) Then all.Add(o)
                Next
            End If
            Dim size = If(AllowPaging, Math.Max(1, PageSize), Math.Max(1, all.Count))
            pageCount = Math.Max(1, (all.Count + size - 1) \ size)
            If CurrentPageIndex >= pageCount OrElse CurrentPageIndex < 0 Then CurrentPageIndex = Math.Max(0, Math.Min(CurrentPageIndex, pageCount - 1))
            Dim first = If(AllowPaging, CurrentPageIndex * size, 0)
            Controls.Clear()
            MasterTableView.DataKeyValues.Clear()
            For i = 0 To Math.Min(size, all.Count - first) - 1
                Dim item = all(first + i), keys As New Hashtable
                For Each k In MasterTableView.DataKeyNames
                    keys(k) = DataBinder.GetPropertyValue(item, k)
                Next
                MasterTableView.DataKeyValues.Add(keys)
                Dim row As New GridDataItem(MasterTableView, i, first + i, item) With {.ID = "r" & i, .EnableViewState = False, .CssClass = If(i Mod 2 = 0, "rgRow", "rgAltRow")}
                Controls.Add(row)
                For Each c In Columns
                    Dim cell As New TableCell
                    row.Cells.Add(cell)
                    If TypeOf c Is GridTemplateColumn Then
                        Dim t = DirectCast(c, GridTemplateColumn).ItemTemplate
                        If t IsNot Nothing Then t.InstantiateIn(cell)
                    ElseIf TypeOf c Is GridBoundColumn Then
                        Dim v = DataBinder.GetPropertyValue(item, c.DataField), f = DirectCast(c, GridBoundColumn).DataFormatString
                        cell.Text = HttpUtility.HtmlEncode(If(f <> "", String.Format(CultureInfo.CurrentCulture, f, v), Convert.ToString(v)))
                    End If
                Next
                row.DataBind()
                RaiseEvent ItemDataBound(Me, New GridItemEventArgs(row))
            Next
        End Sub

        ' Stored filter of a column: "function" & ChrW(1) & "value".
        Private Function Filter(c As GridColumn) As String()
            Return If(TryCast(ViewState("f$" & c.UniqueName), String), "NoFilter" & ChrW(1)).Split(ChrW(1))
        End Function

        Private Function Keep(o As Object) As Boolean
            Const ic = StringComparison.CurrentCultureIgnoreCase
            For Each c In Columns
                Dim f = Filter(c), v = f(1)
                If f(0) = "NoFilter" OrElse c.DataField = "" Then Continue For
                Dim s = Convert.ToString(DataBinder.GetPropertyValue(o, c.DataField)), cmp As Integer
                Dim a, b As Double, d1, d2 As Date
                ' Which of these comparisons applies depends only on whether both strings parse as
                ' numbers or as dates, not on the field's data type as in Telerik's filtering.
                If Double.TryParse(s, a) AndAlso Double.TryParse(v, b) Then
                    cmp = a.CompareTo(b)
                ElseIf Date.TryParse(s, d1) AndAlso Date.TryParse(v, d2) Then
                    cmp = d1.CompareTo(d2)
                Else
                    cmp = String.Compare(s, v, ic)
                End If
                Dim ok As Boolean
                Select Case f(0)
                    Case "Contains" : ok = s.IndexOf(v, ic) >= 0
                    Case "DoesNotContain" : ok = s.IndexOf(v, ic) < 0
                    Case "StartsWith" : ok = s.StartsWith(v, ic)
                    Case "EndsWith" : ok = s.EndsWith(v, ic)
                    Case "EqualTo" : ok = String.Equals(s, v, ic)
                    Case "NotEqualTo" : ok = Not String.Equals(s, v, ic)
                    Case "GreaterThan" : ok = cmp > 0
                    Case "LessThan" : ok = cmp < 0
                    Case "GreaterThanOrEqualTo" : ok = cmp >= 0
                    Case "LessThanOrEqualTo" : ok = cmp <= 0
                    ' Between, NotBetween, IsEmpty, NotIsEmpty, IsNull, NotIsNull and Custom keep
                    ' every row in this stub, while Telerik's grid filters by them.
                    Case Else : ok = True
                End Select
                If Not ok Then Return False
            Next
            Return True
        End Function

        Public Sub RaisePostBackEvent(arg As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim p = arg.Split("$"c)
            If p(0) = "Page" Then
                CurrentPageIndex = CInt(p(1)) - 1
            ElseIf p(0) = "Filter" Then
                Dim fn = Page.Request.Form(UniqueID & "_ff_" & p(1))
                If fn Is Nothing OrElse fn = "NoFilter" Then
                    ViewState.Remove("f$" & p(1))
                Else
                    ViewState("f$" & p(1)) = fn & ChrW(1) & Page.Request.Form(UniqueID & "_fv_" & p(1))
                End If
                CurrentPageIndex = 0
            End If
            Rebind()
        End Sub

        Protected Overrides Function OnBubbleEvent(source As Object, args As EventArgs) As Boolean
            If Not TypeOf args Is GridCommandEventArgs Then Return False
            RaiseEvent ItemCommand(Me, DirectCast(args, GridCommandEventArgs))
            Return True
        End Function

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            w.Write("<table class=""RadGrid"" id=""" & ClientID & """><thead><tr class=""rgHeader"">")
            For Each c In Columns
                w.Write("<th>" & HttpUtility.HtmlEncode(c.HeaderText) & "</th>")
            Next
            w.Write("</tr>")
            If AllowFilteringByColumn Then
                w.Write("<tr class=""rgFilterRow"">")
                For Each c In Columns
                    w.Write("<td>")
                    If c.AllowFiltering AndAlso c.DataField <> "" Then
                        Dim f = Filter(c)
                        w.Write("<input type=""text"" name=""" & UniqueID & "_fv_" & c.UniqueName & """ value=""" & HttpUtility.HtmlAttributeEncode(f(1)) & """ /><select name=""" & UniqueID & "_ff_" & c.UniqueName & """>")
                        For Each m In FilterMenu.Items
                            w.Write("<option" & If(m.Text = f(0), " selected=""selected""", "") & ">" & HttpUtility.HtmlEncode(m.Text) & "</option>")
                        Next
                        w.Write("</select><input type=""button"" value=""Filter"" onclick=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackEventReference(Me, "Filter$" & c.UniqueName)) & """ />")
                    End If
                    w.Write("</td>")
                Next
                w.Write("</tr>")
            End If
            w.Write("</thead><tbody>")
            If Controls.Count = 0 Then w.Write("<tr><td colspan=""" & Columns.Count & """>No records to display.</td></tr>")
            RenderChildren(w)
            w.Write("</tbody>")
            If AllowPaging Then
                w.Write("<tfoot><tr class=""rgPager""><td colspan=""" & Columns.Count & """>Page: ")
                For p = 1 To pageCount
                    w.Write(If(p = CurrentPageIndex + 1, "<span class=""rgCurrentPage"">" & p & "</span> ",
                               "<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, "Page$" & p)) & """>" & p & "</a> "))
                Next
                w.Write("</td></tr></tfoot>")
            End If
            w.Write("</table>")
        End Sub
    End Class

End Namespace
