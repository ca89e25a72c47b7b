' Stand-in for the Telerik UI for ASP.NET AJAX suite, which no registry serves: only the controls and members that the YubiKey page and its markup use.

Public Class RadScriptManager
  Inherits ScriptManager
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class RadAjaxManager
  Inherits Control

  Public Property AsyncPostBackTimeout As Integer

  <PersistenceMode(PersistenceMode.InnerProperty)>
  Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

  Protected Overrides Sub OnInit(e As EventArgs)
    MyBase.OnInit(e)
    AddHandler Page.InitComplete, AddressOf AddUpdatePanels
  End Sub

  ' Puts each updated control into an UpdatePanel that only its settings' AjaxControlIDs post back to
  Private Sub AddUpdatePanels(sender As Object, e As EventArgs)
    Dim Panels As New Dictionary(Of String, UpdatePanel)
    For Each Setting As AjaxSetting In AjaxSettings
      For Each Updated As AjaxUpdatedControl In Setting.UpdatedControls
        If Not Panels.ContainsKey(Updated.ControlID) Then
          Dim Target As Control = Page.FindControl(Updated.ControlID)
          Dim Panel As New UpdatePanel With {.ID = Updated.ControlID & "Panel", .UpdateMode = UpdatePanelUpdateMode.Conditional, .ChildrenAsTriggers = False, .RenderMode = Updated.UpdatePanelRenderMode}
          Target.Parent.Controls.AddAt(Target.Parent.Controls.IndexOf(Target), Panel)
          Panel.ContentTemplateContainer.Controls.Add(Target)
          Panels(Updated.ControlID) = Panel
        End If
        Panels(Updated.ControlID).Triggers.Add(New AsyncPostBackTrigger With {.ControlID = Setting.AjaxControlID})
      Next
    Next
    RegisterPostBackControls(Page)
  End Sub

  ' Postbacks that the settings don't name stay full postbacks
  Private Sub RegisterPostBackControls(Parent As Control)
    For Each Child As Control In Parent.Controls
      If (TypeOf Child Is IPostBackEventHandler OrElse TypeOf Child Is IPostBackDataHandler) AndAlso Not TypeOf Child Is ScriptManager AndAlso Not AjaxSettings.Any(Function(Setting) Setting.AjaxControlID = Child.ID) Then ScriptManager.GetCurrent(Page).RegisterPostBackControl(Child)
      RegisterPostBackControls(Child)
    Next
  End Sub

  Public Sub Alert(Text As String)
    ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "Alert", "alert(" & HttpUtility.JavaScriptStringEncode(Text, True) & ");", True)
  End Sub
End Class

<ParseChildren(True)>
Public Class AjaxSetting
  Public Property AjaxControlID As String

  <PersistenceMode(PersistenceMode.InnerProperty)>
  Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
End Class

Public Class AjaxUpdatedControl
  Public Property ControlID As String
  Public Property UpdatePanelRenderMode As UpdatePanelRenderMode
End Class

Public Class RadAjaxPanel
  Inherits Panel
End Class

Public Class RadButton
  Inherits Button
End Class

Public Class RadComboBoxItem
  Public Property Text As String
  Public Property Value As String
End Class

Public Class RadComboBoxSelectedIndexChangedEventArgs
  Inherits EventArgs
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class RadComboBox
  Inherits WebControl
  Implements IPostBackDataHandler

  Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

  ''' <summary>
  ''' Skin and DropDownWidth are only stored here and never reach the markup, whereas Telerik's
  ''' RadComboBox styles itself by them.
  ''' </summary>
  Public Property Skin As String
  Public Property DropDownWidth As Unit
  Public Property CausesValidation As Boolean
  Public Property AutoPostBack As Boolean

  <PersistenceMode(PersistenceMode.InnerProperty)>
  Public ReadOnly Property Items As New List(Of RadComboBoxItem)

  Public Property SelectedValue As String
    Get
      If ViewState("SelectedValue") IsNot Nothing Then Return ViewState("SelectedValue")
      Return If(Items.Count > 0, Items(0).Value, "")
    End Get
    Set(value As String)
      ViewState("SelectedValue") = value
    End Set
  End Property

  ''' <summary>
  ''' This stub renders a plain select with option tags, unlike Telerik's RadComboBox, whose markup
  ''' is its own input and drop-down list driven by client script.
  ''' </summary>
  Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
    Get
      Return HtmlTextWriterTag.Select
    End Get
  End Property

  Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
    writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
    If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
    MyBase.AddAttributesToRender(writer)
  End Sub

  Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
    For Each Item As RadComboBoxItem In Items
      writer.AddAttribute(HtmlTextWriterAttribute.Value, Item.Value)
      If Item.Value = SelectedValue Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
      writer.RenderBeginTag(HtmlTextWriterTag.Option)
      writer.WriteEncodedText(Item.Text)
      writer.RenderEndTag()
    Next
  End Sub

  Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
    If postCollection(postDataKey) = SelectedValue Then Return False
    SelectedValue = postCollection(postDataKey)
    Return True
  End Function

  Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
  End Sub
End Class

Public Enum BarcodeOutputType
  SVG_VML
End Enum

Namespace Barcode.Modes
  Public Enum ErrorCorrectionLevel
    L
    M
    Q
    H
  End Enum

  Public Enum CodeMode
    Numeric
    Alphanumeric
    [Byte]
  End Enum
End Namespace

<Serializable>
Public Class QRCodeSettings
  Public Property ErrorCorrectionLevel As Barcode.Modes.ErrorCorrectionLevel
  Public Property Mode As Barcode.Modes.CodeMode
  Public Property Version As Integer
  Public Property DotSize As Integer
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class RadBarcode
  Inherits WebControl

  ''' <summary>
  ''' Type and OutputType are never read: this stub always draws a QR code as SVG, whereas Telerik's
  ''' RadBarcode draws whichever symbology Type names.
  ''' </summary>
  Public Property Type As String

  Public Property Text As String
    Get
      Return ViewState("Text")
    End Get
    Set(value As String)
      ViewState("Text") = value
    End Set
  End Property

  Public Property OutputType As BarcodeOutputType

  <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
  Public ReadOnly Property QRCodeSettings As New QRCodeSettings

  Protected Overrides Function SaveViewState() As Object
    Return New Pair(MyBase.SaveViewState(), QRCodeSettings)
  End Function

  Protected Overrides Sub LoadViewState(savedState As Object)
    MyBase.LoadViewState(savedState.First)
    _QRCodeSettings = savedState.Second
  End Sub

  Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
    If String.IsNullOrEmpty(Text) Then Return
    Dim Allowed As String = {"0123456789", "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:", Nothing}(QRCodeSettings.Mode)
    If Allowed IsNot Nothing AndAlso Text.Any(Function(Character) Not Allowed.Contains(Character)) Then Throw New ArgumentException("QR code mode " & QRCodeSettings.Mode.ToString & " cannot encode the text.")
    Dim Level As QRCodeGenerator.ECCLevel = [Enum].Parse(GetType(QRCodeGenerator.ECCLevel), QRCodeSettings.ErrorCorrectionLevel.ToString)
    Using Generator As New QRCodeGenerator, Data As QRCodeData = Generator.CreateQrCode(Text, Level, False, False, QRCodeGenerator.EciMode.Default, QRCodeSettings.Version), Code As New SvgQRCode(Data)
      writer.Write(Code.GetGraphic(QRCodeSettings.DotSize))
    End Using
  End Sub
End Class
