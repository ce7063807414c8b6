' A small stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI), not Telerik's code: only the controls and
' members the Security Groups page uses, written from its calls. Plain HTML and ordinary ASP.NET postbacks.
Namespace Telerik.Web.UI

    Public Class RadCodeBlock
        Inherits Control
    End Class

    ''' <summary>
    ''' Telerik's RadAjaxPanel updates its content through AJAX requests; this one is a plain Panel,
    ''' so its postbacks reload the whole page.
    ''' </summary>
    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    ''' <summary>
    ''' Telerik's RadScriptManager adds script combining to ScriptManager; this stub adds nothing.
    ''' </summary>
    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxManager
        Inherits Control
        Private count As Integer

        Public Sub Alert(text As String)
            count += 1
            Page.ClientScript.RegisterStartupScript(GetType(RadAjaxManager), "alert" & count, "alert(" & HttpUtility.JavaScriptStringEncode(text, True) & ");", True)
        End Sub
    End Class

    Public Class RadMenuItem
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Enabled As Boolean = True
    End Class

    Public Class RadMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As RadMenuItem

        Public Sub New(item As RadMenuItem)
            Me.Item = item
        End Sub
    End Class

    Public Delegate Sub RadMenuEventHandler(sender As Object, e As RadMenuEventArgs)

    <ParseChildren(True)>
    Public Class RadMenu
        Inherits Control
        Implements IPostBackEventHandler

        Public Event ItemClick As RadMenuEventHandler
        ''' <summary>
        ''' Telerik calls this client handler as (sender, eventArgs) and cancels through
        ''' eventArgs.set_cancel(true); here it gets the clicked link element and cancels the
        ''' postback by returning false.
        ''' </summary>
        Public Property OnClientItemClicking As String = ""
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Items As New List(Of RadMenuItem)

        Public Function FindItemByText(text As String) As RadMenuItem
            Return Items.Find(Function(i) i.Text = text)
        End Function

        Public Sub RaisePostBackEvent(arg As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim i As Integer
            If Integer.TryParse(arg, i) AndAlso i >= 0 AndAlso i < Items.Count AndAlso Items(i).Enabled Then RaiseEvent ItemClick(Me, New RadMenuEventArgs(Items(i)))
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            w.Write("<div class=""RadMenu"" id=""" & ClientID & """>")
            For i = 0 To Items.Count - 1
                Dim t = HttpUtility.HtmlEncode(Items(i).Text)
                If Items(i).Enabled Then
                    w.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, i.ToString())) & """" &
                            If(OnClientItemClicking <> "", " onclick=""return " & OnClientItemClicking & "(this)""", "") & ">" & t & "</a> ")
                Else
                    w.Write("<span class=""rmDisabled"">" & t & "</span> ")
                End If
            Next
            w.Write("</div>")
        End Sub
    End Class

    Public Class RadComboBoxItem
        Public Property Text As String = ""
        Public Property Value As String = ""
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Text As String
        Public ReadOnly Property OldText As String
        Public ReadOnly Property Value As String
        Public ReadOnly Property OldValue As String

        Public Sub New(text As String, oldText As String, value As String, oldValue As String)
            Me.Text = text : Me.OldText = oldText : Me.Value = value : Me.OldValue = oldValue
        End Sub
    End Class

    <ParseChildren(True)>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Private oldIndex As Integer
        Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)
        Public Property AutoPostBack As Boolean
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Items As New List(Of RadComboBoxItem)

        Public Property SelectedIndex As Integer
            Get
                Return If(ViewState("si"), 0)
            End Get
            Set(v As Integer)
                ViewState("si") = v
            End Set
        End Property

        Public Property SelectedValue As String
            Get
                Return If(SelectedIndex < Items.Count, Items(SelectedIndex).Value, "")
            End Get
            Set(v As String)
                Dim i = Items.FindIndex(Function(x) x.Value = v)
                If i >= 0 Then SelectedIndex = i
            End Set
        End Property

        Public Function LoadPostData(key As String, values As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim i = Items.FindIndex(Function(x) x.Value = values(key))
            If Not Enabled OrElse i < 0 OrElse i = SelectedIndex Then Return False
            oldIndex = SelectedIndex
            SelectedIndex = i
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs(Items(SelectedIndex).Text, Items(oldIndex).Text, SelectedValue, Items(oldIndex).Value))
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            w.Write("<select id=""" & ClientID & """ name=""" & UniqueID & """" & If(Enabled, "", " disabled=""disabled""") &
                    If(AutoPostBack, " onchange=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackEventReference(Me, "")) & """", "") & ">")
            For i = 0 To Items.Count - 1
                w.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(Items(i).Value) & """" & If(i = SelectedIndex, " selected=""selected""", "") & ">" & HttpUtility.HtmlEncode(Items(i).Text) & "</option>")
            Next
            w.Write("</select>")
        End Sub
    End Class

End Namespace
