' Builds and renders a print preview page. The constructor loads shared resources once, and
' FrameworkInitialize points the page at them and builds the control tree; each builder returns
' one element, which its parent adds in document order. The head uses its own render method, which
' writes its children by index and puts inline script and resource text between them, including
' the request's Page value. Named elements are stored in inherited fields so page code can show,
' hide or fill them; the title div and the close image start hidden.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Namespace ASP
<Global.System.Runtime.CompilerServices.CompilerGlobalScope()> _
Public Class crm_crmprint_aspx
    Inherits Global.CRM_CRMPrint

    ''' <summary>
    ''' Shared by all instances of the page. The first constructor sets it after storing the
    ''' resource and dependency objects, so later instances reuse those objects.
    ''' </summary>
    Private Shared __initialized As Boolean

    Private Shared __stringResource As Object

    Private Shared __fileDependencies As Object

    <DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        Me.AppRelativeVirtualPath = "~/CRM/CRMPrint.aspx"
        If Not crm_crmprint_aspx.__initialized Then
            crm_crmprint_aspx.__stringResource = Me.ReadStringResource()
            ' An upper bound of 1 gives two entries: the markup file and its code file.
            Dim dependencies(1) As String
            dependencies(0) = "~/CRM/CRMPrint.aspx"
            dependencies(1) = "~/CRM/CRMPrint.aspx.vb"
            crm_crmprint_aspx.__fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            crm_crmprint_aspx.__initialized = True
        End If
        ' This runs on every construction, not only the first. ScriptTimeout is measured in
        ' seconds.
        Me.Server.ScriptTimeout = 30000000
    End Sub

    ''' <summary>
    ''' Returning False means handlers such as Page_Load are not bound by their names, so page code
    ''' must attach them explicitly.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            Return False
        End Get
    End Property

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control3() As HtmlTitle
        Dim ctrl As HtmlTitle = New HtmlTitle()
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl("Print"))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control4() As HtmlLink
        Dim ctrl As HtmlLink = New HtmlLink()
        ctrl.Href = "../CSS/bluestyle.css"
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control5() As HtmlLink
        Dim ctrl As HtmlLink = New HtmlLink()
        ctrl.Href = "../CSS/StyleReport.css"
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control6() As HtmlLink
        Dim ctrl As HtmlLink = New HtmlLink()
        ctrl.Href = "../css/EMRPatientRecord.css"
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control7() As HtmlLink
        Dim ctrl As HtmlLink = New HtmlLink()
        CType(ctrl, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
        ctrl.Href = "Img/favicon.ico"
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControl__control2() As HtmlHead
        Dim ctrl As HtmlHead = New HtmlHead("head")
        Dim titleCtrl As HtmlTitle = Me.__BuildControl__control3()
        Dim blueStyleLink As HtmlLink
        Dim reportStyleLink As HtmlLink
        Dim recordStyleLink As HtmlLink
        Dim iconLink As HtmlLink
        ' Children are added in the order title (0), three stylesheets (1 to 3) and icon (4).
        ' __Render__control2 reads them by these indexes, so adding or reordering a child here
        ' shifts what each index renders.
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(titleCtrl)
        blueStyleLink = Me.__BuildControl__control4()
        parser.AddParsedSubObject(blueStyleLink)
        reportStyleLink = Me.__BuildControl__control5()
        parser.AddParsedSubObject(reportStyleLink)
        recordStyleLink = Me.__BuildControl__control6()
        parser.AddParsedSubObject(recordStyleLink)
        iconLink = Me.__BuildControl__control7()
        parser.AddParsedSubObject(iconLink)
        ' Replaces the head's default child rendering so that literal script and resource text can
        ' be written between the children.
        ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.__Render__control2))
        Return ctrl
    End Function

    ''' <summary>
    ''' The jQuery script tag is written between the StyleReport stylesheet (index 2) and the
    ''' EMRPatientRecord stylesheet (index 3), so it loads before the last stylesheet and the icon.
    ''' </summary>
    Private Sub __Render__control2(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
        parameterContainer.Controls(0).RenderControl(__w)
        parameterContainer.Controls(1).RenderControl(__w)
        parameterContainer.Controls(2).RenderControl(__w)
        __w.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    ")
        parameterContainer.Controls(3).RenderControl(__w)
        __w.Write(vbCrLf & "    <!-- Fav and touch icons -->" & vbCrLf & "    ")
        parameterContainer.Controls(4).RenderControl(__w)
        ' The arguments are an offset and a length into the shared resource. The first slice
        ' covers 0 to 575, and the next one starts at 575 and runs for 2515, ending at 3090.
        Me.WriteUTF8ResourceString(__w, 0, 575, True)
        ' The Page request value is escaped for use inside a JavaScript string and written between
        ' the two resource slices. If the value is absent, the encoder returns an empty string.
        __w.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(__w, 575, 2515, True)
    End Sub

    <DebuggerNonUserCode()> _
    Private Function __BuildControlspTitle() As HtmlGenericControl
        Dim ctrl As HtmlGenericControl = New HtmlGenericControl("span")
        ' Stores the span in the inherited field so page code can change the title text.
        Me.spTitle = ctrl
        ctrl.ID = "spTitle"
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl("Print Preview"))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControlDivRightCloseButton() As HtmlGenericControl
        Dim ctrl As HtmlGenericControl = New HtmlGenericControl("div")
        Me.DivRightCloseButton = ctrl
        ctrl.ID = "DivRightCloseButton"
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <img src=""../Img/whiteclose.png"" id=""btnDialogClose"" style=""margin-left: -3px;"" title=""Close""" & vbCrLf & "                alt="""" />" & vbCrLf & "        "))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControlDivTitle() As HtmlGenericControl
        Dim ctrl As HtmlGenericControl = New HtmlGenericControl("div")
        Me.DivTitle = ctrl
        ctrl.ID = "DivTitle"
        ' With Visible False the server leaves this div out of the output entirely. The wrapper
        ' around spTitle is different: it is sent to the browser and hidden only by CSS.
        ctrl.Visible = False
        CType(ctrl, IAttributeAccessor).SetAttribute("class", "TitleDisplay")
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControlimgbtnclose() As HtmlImage
        Dim ctrl As HtmlImage = New HtmlImage()
        Me.imgbtnclose = ctrl
        ctrl.ID = "imgbtnclose"
        ' Hidden on the server like DivTitle, so no img tag is sent unless page code sets Visible
        ' to True.
        ctrl.Visible = False
        ctrl.Alt = "Close"
        CType(ctrl, IAttributeAccessor).SetAttribute("title", "Close")
        ctrl.Src = "../img/Icon_Close.jpg"
        CType(ctrl, IAttributeAccessor).SetAttribute("style", "border: none; cursor: pointer;")
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
        Dim ctrl As HtmlGenericControl = New HtmlGenericControl("div")
        ' Exposed through an inherited field, which gives page code a container for the content to
        ' preview.
        Me.PrintAreaDiv = ctrl
        ctrl.ID = "PrintAreaDiv"
        CType(ctrl, IAttributeAccessor).SetAttribute("style", "display: block; color: Black")
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Function __BuildControlfrmPrintPreview() As HtmlForm
        Dim ctrl As HtmlForm = New HtmlForm()
        Me.frmPrintPreview = ctrl
        ctrl.ID = "frmPrintPreview"
        Dim titleSpan As HtmlGenericControl
        Dim closeButtonDiv As HtmlGenericControl
        Dim titleDivCtrl As HtmlGenericControl
        Dim closeImage As HtmlImage
        Dim printArea As HtmlGenericControl
        Dim parser As IParserAccessor = CType(ctrl, IParserAccessor)
        ' The title span sits in a wrapper hidden with display none, so the browser receives it
        ' but does not show it.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div style=""display: none;"" class=""TitleDisplay"">" & vbCrLf & "        "))
        titleSpan = Me.__BuildControlspTitle()
        parser.AddParsedSubObject(titleSpan)
        parser.AddParsedSubObject(New LiteralControl("</div>" & vbCrLf & "    <div id=""PGBorder"" style="""">" & vbCrLf & "        "))
        closeButtonDiv = Me.__BuildControlDivRightCloseButton()
        parser.AddParsedSubObject(closeButtonDiv)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        titleDivCtrl = Me.__BuildControlDivTitle()
        parser.AddParsedSubObject(titleDivCtrl)
        ' This slice starts at offset 3090, right where the head's second slice ends (575 + 2515),
        ' and runs for 389.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3090, 389, True))
        closeImage = Me.__BuildControlimgbtnclose()
        parser.AddParsedSubObject(closeImage)
        ' Follows the close image, so any page code that fills the preview uses PrintAreaDiv,
        ' which comes next and stays inside PGBorder.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "        "))
        printArea = Me.__BuildControlPrintAreaDiv()
        parser.AddParsedSubObject(printArea)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
        Return ctrl
    End Function

    <DebuggerNonUserCode()> _
    Private Sub __BuildControlTree(ByVal __ctrl As crm_crmprint_aspx)
        ' Runs before any control is created, so culture settings are in place when the tree is
        ' built.
        Me.InitializeCulture()
        Dim headCtrl As HtmlHead
        Dim formCtrl As HtmlForm
        Dim parser As IParserAccessor = CType(__ctrl, IParserAccessor)
        ' The leading literal becomes the page's first child and carries the doctype and the
        ' opening html tag. The head, body literal, form and closing literal follow in that order.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        headCtrl = Me.__BuildControl__control2()
        parser.AddParsedSubObject(headCtrl)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        formCtrl = Me.__BuildControlfrmPrintPreview()
        parser.AddParsedSubObject(formCtrl)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>"))
    End Sub

    <DebuggerNonUserCode()> _
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' Has to run before the tree is built, because the resource-based literals read their text
        ' through this pointer.
        Me.SetStringResourcePointer(crm_crmprint_aspx.__stringResource, 0)
        Me.__BuildControlTree(Me)
        Me.AddWrappedFileDependencies(crm_crmprint_aspx.__fileDependencies)
        ' Enables request validation. The Page value is read later, during head rendering, so that
        ' read is checked too.
        Me.Request.ValidateInput()
    End Sub

    <DebuggerNonUserCode()> _
    Public Overrides Function GetTypeHashCode() As Integer
        ' A fixed constant, so every instance reports the same type identity.
        Return 42742860
    End Function

    <DebuggerNonUserCode()> _
    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
