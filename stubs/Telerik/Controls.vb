' Stand-in for the Telerik ASP.NET AJAX controls (Telerik.Web.UI), built on System.Web's controls,
' with only the members that the page, its designer file and its markup use. Postbacks are full
' postbacks, with no AJAX.
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Class ControlItem
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Selected As Boolean
        Public ReadOnly Property Attributes As New AttributeCollection(New StateBag())
    End Class

    Public Class RadComboBoxItem
        Inherits ControlItem
    End Class

    Public Class RadListBoxItem
        Inherits ControlItem

        ''' <summary>
        ''' This is neither rendered nor kept in view state, so it is gone after a postback, whereas
        ''' Telerik draws this image beside the item's text.
        ''' </summary>
        Public Property ImageUrl As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String, ByVal value As String)
            Me.Text = text
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Renders its items as a select, keeps them with their attributes in view state and reads the
    ''' posted choice back by value.
    ''' </summary>
    Public MustInherit Class RadItemsControl(Of T As {ControlItem, New})
        Inherits WebControl
        Implements IPostBackDataHandler

        Public ReadOnly Property Items As New List(Of T)
        Public Property AutoPostBack As Boolean
        Protected MustOverride ReadOnly Property Multiple As Boolean

        Public ReadOnly Property SelectedItems As List(Of T)
            Get
                Return Items.FindAll(Function(item) item.Selected)
            End Get
        End Property

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Select
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If Multiple Then writer.AddAttribute(HtmlTextWriterAttribute.Multiple, "multiple")
            If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For Each item As T In Items
                writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
                If item.Selected Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
            Next
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim state As New ArrayList
            For Each item As T In Items
                Dim attributes As New Hashtable
                For Each key As String In item.Attributes.Keys
                    attributes(key) = item.Attributes(key)
                Next
                state.Add(New Object() {item.Text, item.Value, item.Selected, attributes})
            Next
            Return New Pair(MyBase.SaveViewState(), state)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            MyBase.LoadViewState(savedState.First)
            Items.Clear()
            For Each saved As Object() In savedState.Second
                Dim item As New T With {.Text = saved(0), .Value = saved(1), .Selected = saved(2)}
                For Each attribute As DictionaryEntry In saved(3)
                    item.Attributes.Add(attribute.Key, attribute.Value)
                Next
                Items.Add(item)
            Next
        End Sub

        Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted() As String = postCollection.GetValues(postDataKey)
            For Each item As T In Items
                item.Selected = posted IsNot Nothing AndAlso Array.IndexOf(posted, item.Value) >= 0
            Next
            ' Returning False here means a RadListBox never raises a change event, whereas
            ' Telerik's list box offers SelectedIndexChanged.
            Return False
        End Function

        Public Overridable Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

    End Class

    ''' <summary>
    ''' Carries no data, unlike Telerik's arguments, which give the old and new text and value.
    ''' </summary>
    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class RadComboBox
        Inherits RadItemsControl(Of RadComboBoxItem)

        Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As RadComboBoxSelectedIndexChangedEventArgs)

        Protected Overrides ReadOnly Property Multiple As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The item shown: the selected one, else the first, as a browser shows a select.
        ''' </summary>
        Public ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                If SelectedItems.Count > 0 Then Return SelectedItems(0)
                If Items.Count > 0 Then Return Items(0)
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property SelectedValue As String
            Get
                If SelectedItem Is Nothing Then Return ""
                Return SelectedItem.Value
            End Get
        End Property

        Public Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
            Dim before As String = SelectedValue
            MyBase.LoadPostData(postDataKey, postCollection)
            Return SelectedValue <> before
        End Function

        Public Overrides Sub RaisePostDataChangedEvent()
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
        End Sub

    End Class

    Public Class RadListBox
        Inherits RadItemsControl(Of RadListBoxItem)

        Public Property SelectionMode As ListSelectionMode

        Protected Overrides ReadOnly Property Multiple As Boolean
            Get
                Return SelectionMode = ListSelectionMode.Multiple
            End Get
        End Property

    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadAjaxManager
        Inherits Control
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class RadAjaxLoadingPanel
        Inherits Panel
    End Class

    ''' <summary>
    ''' Renders as a plain div holding its children, with no tabs and no selection, unlike Telerik's
    ''' tab strip.
    ''' </summary>
    Public Class RadTabStrip
        Inherits Panel
    End Class

    ''' <summary>
    ''' Every page view inside renders at once here, whereas Telerik shows only the selected one.
    ''' </summary>
    Public Class RadMultiPage
        Inherits Panel
    End Class

    Public Class RadPageView
        Inherits Panel
    End Class

End Namespace
