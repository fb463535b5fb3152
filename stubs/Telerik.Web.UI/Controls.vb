' Stand-in for Telerik.Web.UI (not served by any registry): RadComboBox, RadComboBoxItem,
' RadTextBox and RadDatePicker as plain Web controls, with only the members that the project's
' code calls. RadComboBox renders a <select> and reads the posted value back.
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI
    Public Class RadComboBoxItem
        Public Property Text As String
        Public Property Value As String

        Public Sub New(ByVal Text As String)
            Me.New(Text, Text)
        End Sub

        Public Sub New(ByVal Text As String, ByVal Value As String)
            Me.Text = Text
            Me.Value = Value
        End Sub
    End Class

    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public ReadOnly Property Items As New List(Of RadComboBoxItem)
        ''' <summary>
        ''' DataValueField and DataTextField are only stored here; nothing in this stub binds data
        ''' or reads them, whereas Telerik's RadComboBox builds its items from these fields when it
        ''' is data-bound.
        ''' </summary>
        Public Property DataValueField As String
        Public Property DataTextField As String

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Select)
        End Sub

        Public Property SelectedIndex As Integer
            Get
                Return If(ViewState("SelectedIndex") Is Nothing, -1, CInt(ViewState("SelectedIndex")))
            End Get
            Set(ByVal value As Integer)
                ViewState("SelectedIndex") = value
            End Set
        End Property

        Public ReadOnly Property SelectedValue As String
            Get
                Return If(SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count, Items(SelectedIndex).Value, "")
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return If(SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count, Items(SelectedIndex).Text, "")
            End Get
        End Property

        Public Function FindItemIndexByValue(ByVal Value As String) As Integer
            Return Items.FindIndex(Function(Item) Item.Value = Value)
        End Function

        Public Function FindItemIndexByText(ByVal Text As String) As Integer
            Return Items.FindIndex(Function(Item) Item.Text = Text)
        End Function

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), Items.Select(Function(Item) New Pair(Item.Text, Item.Value)).ToArray())
        End Function

        Protected Overrides Sub LoadViewState(ByVal SavedState As Object)
            Dim State As Pair = CType(SavedState, Pair)
            MyBase.LoadViewState(State.First)
            Items.Clear()
            For Each Item As Pair In CType(State.Second, Pair())
                Items.Add(New RadComboBoxItem(CStr(Item.First), CStr(Item.Second)))
            Next
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If Page IsNot Nothing Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For i As Integer = 0 To Items.Count - 1
                writer.AddAttribute(HtmlTextWriterAttribute.Value, Items(i).Value)
                If i = SelectedIndex Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(Items(i).Text)
                writer.RenderEndTag()
            Next
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim Index As Integer = FindItemIndexByValue(postCollection(postDataKey))
            If Index = SelectedIndex Then Return False
            SelectedIndex = Index
            Return True
        End Function

        ''' <summary>
        ''' The body is empty, so a changed selection raises no event in this stub, unlike Telerik's
        ''' RadComboBox, which raises SelectedIndexChanged on postback when the selected item
        ''' changed.
        ''' </summary>
        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    Public Class RadTextBox
        Inherits TextBox
    End Class

    Public Class RadDatePicker
        Inherits TextBox

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return DbSelectedDate Is Nothing
            End Get
        End Property

        Public ReadOnly Property DbSelectedDate As Object
            Get
                Dim Value As Date
                If Date.TryParse(Text, Value) Then Return Value
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
