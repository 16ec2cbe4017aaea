' Stand-in for the Telerik.Web.UI control suite, which no registry serves here: plain ASP.NET
' controls with the members that the pages use, so the pages run without the vendor's controls.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    ''' <summary>A DataGrid that is its own master table view, pages itself and raises ItemDataBound with GridItemEventArgs.</summary>
    Public Class RadGrid
        Inherits DataGrid

        Public Shadows Event ItemDataBound(ByVal sender As Object, ByVal e As GridItemEventArgs)
        Public Property AllowFilteringByColumn As Boolean
        Public ReadOnly Property ExpandCollapseColumn As New GridExpandColumn()
        Public ReadOnly Property SortExpressions As New List(Of String)()
        Public ReadOnly Property GroupByExpressions As New List(Of String)()

        Public ReadOnly Property MasterTableView() As RadGrid
            Get
                Return Me
            End Get
        End Property

        Public Sub Rebind()
            DataBind()
        End Sub

        Protected Overrides Sub OnItemDataBound(ByVal e As DataGridItemEventArgs)
            MyBase.OnItemDataBound(e)
            RaiseEvent ItemDataBound(Me, New GridItemEventArgs(e.Item))
        End Sub

        Protected Overrides Sub OnPageIndexChanged(ByVal e As DataGridPageChangedEventArgs)
            MyBase.OnPageIndexChanged(e)
            CurrentPageIndex = e.NewPageIndex
            DataBind()
        End Sub
    End Class

    Public Class GridExpandColumn
        Public Property ExpandImageUrl As String
    End Class

    Public Class GridItemEventArgs
        Inherits DataGridItemEventArgs

        Public Sub New(ByVal item As DataGridItem)
            MyBase.New(item)
        End Sub
    End Class

    ''' <summary>A postback target: __doPostBack(its UniqueID, argument) raises AjaxRequest with the argument.</summary>
    Public Class RadAjaxManager
        Inherits Control
        Implements IPostBackEventHandler

        Public Event AjaxRequest(ByVal sender As Object, ByVal e As AjaxRequestEventArgs)

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' Makes the page render __doPostBack.
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs(eventArgument))
        End Sub
    End Class

    Public Class AjaxRequestEventArgs
        Inherits EventArgs

        Public Sub New(ByVal argument As String)
            Me.Argument = argument
        End Sub

        Public ReadOnly Property Argument As String
    End Class

    ''' <summary>Renders nothing: the pages open their windows with window.open.</summary>
    Public Class RadWindow
        Inherits Control
    End Class

    Public Class RadWindowManager
        Inherits Control
    End Class

    ''' <summary>
    ''' A TextBox that suggests items while the user types: the browser asks the server through an
    ''' ASP.NET client callback with "NumberOfItems|Text", which raises ItemsRequested; the answer,
    ''' the message and then one item a line, fills the input's datalist.
    ''' </summary>
    Public Class RadComboBox
        Inherits TextBox
        Implements ICallbackEventHandler

        Public ReadOnly Property Items As New List(Of RadComboBoxItem)()
        Public Event ItemsRequested(ByVal sender As Object, ByVal e As RadComboBoxItemsRequestedEventArgs)
        Private _request As RadComboBoxItemsRequestedEventArgs

        Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements ICallbackEventHandler.RaiseCallbackEvent
            Dim parts() As String = eventArgument.Split(New Char() {"|"c}, 2)
            _request = New RadComboBoxItemsRequestedEventArgs With {.NumberOfItems = CInt(parts(0)), .Text = parts(1)}
            RaiseEvent ItemsRequested(Me, _request)
        End Sub

        Public Function GetCallbackResult() As String Implements ICallbackEventHandler.GetCallbackResult
            Return _request.Message & vbLf & String.Join(vbLf, Items.Select(Function(item) item.Text))
        End Function

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' RadComboBox_Request gathers the form's fields anew, so that the callback posts what was typed.
            Page.ClientScript.RegisterClientScriptBlock(GetType(RadComboBox), "RadComboBox", _
                "function RadComboBox_Request(input, more) { var list = document.getElementById(input.id + '_items');" & _
                " if (!more) list.innerHTML = ''; __theFormPostData = ''; __theFormPostCollection = []; WebForm_InitCallback();" & _
                " return list.options.length + '|' + input.value; }" & vbLf & _
                "function RadComboBox_Show(result, id) { var lines = result.split('\n'), list = document.getElementById(id + '_items');" & _
                " for (var i = 1; i < lines.length; i++) if (lines[i]) { var option = document.createElement('option'); option.value = lines[i]; list.appendChild(option); }" & _
                " document.getElementById(id + '_message').innerHTML = lines[0]; }", True)
            Attributes("list") = ClientID & "_items"
            Attributes("autocomplete") = "off"
            Attributes("onkeyup") = CallbackScript(False)
        End Sub

        Private Function CallbackScript(ByVal more As Boolean) As String
            Return Page.ClientScript.GetCallbackEventReference(Me, "RadComboBox_Request(document.getElementById('" & ClientID & "'), " & more.ToString().ToLower() & ")", _
                                                              "RadComboBox_Show", "'" & ClientID & "'")
        End Function

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            writer.Write("<datalist id=""{0}_items""></datalist> <a href=""#"" onclick=""{1}; return false;"">more</a> <span id=""{0}_message""></span>", ClientID, CallbackScript(True))
        End Sub
    End Class

    Public Class RadComboBoxItem
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Property Text As String
    End Class

    Public Class RadComboBoxItemsRequestedEventArgs
        Inherits EventArgs

        Public Property Text As String
        Public Property NumberOfItems As Integer
        Public Property Message As String
    End Class

    ''' <summary>A TextBox whose text is read and written as a date.</summary>
    Public Class RadDateTimePicker
        Inherits TextBox

        Public Property SelectedDate() As Date?
            Get
                Dim value As Date
                If Date.TryParse(Text, value) Then Return value
                Return Nothing
            End Get
            Set(ByVal Value As Date?)
                Text = If(Value.HasValue, Value.Value.ToString("yyyy-MM-dd HH:mm:ss"), "")
            End Set
        End Property
    End Class

End Namespace
