Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class simulator_aspx
        Inherits Global.simulator

        Private Shared __initialized As Boolean
        Private Shared __fileDependencies As Object
        Private Shared __PageInspector_SetTraceDataMethod As MethodInfo = __PageInspector_LoadHelper("SetTraceData")

        <DebuggerNonUserCode()>
        Public Sub New()
            ' Sets the virtual path before any page-relative work, such as resolving the
            ' dependency paths below.
            Me.AppRelativeVirtualPath = "~/simulator.aspx"
            ' __initialized is Shared, so only the first instance in the application domain builds
            ' the dependency list; later instances reuse it.
            If Not __initialized Then
                Dim dependencies As String() = New String(1) {}
                dependencies(0) = "~/simulator.aspx"
                dependencies(1) = "~/simulator.aspx.vb"
                ' Both the page markup and its code-behind are listed, so a change to either can
                ' invalidate this compiled page.
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' ScriptTimeout is in seconds and is set on every instance, so a request to this page
            ' may run far longer than usual before the server aborts it.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' Returning False stops the framework from binding Page_* methods by name;
                ' handlers are attached through Handles clauses in the code-behind instead, as
                ' Page_Init does.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The two False arguments make Type.GetType return Nothing, rather than throw, when the
        ''' tracing assembly or type is not available; the method is then looked up by exact name.
        ''' </summary>
        Private Shared Function __PageInspector_LoadHelper(ByVal helperName As String) As MethodInfo
            Dim helperType As Type = Type.GetType("Microsoft.VisualStudio.Web.PageInspector.Runtime.WebForms.TraceHelpers, Microsoft.VisualStudio.Web.PageInspector.Tracing, Version=14.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False, False)
            If helperType IsNot Nothing Then
                Return helperType.GetMethod(helperName)
            Else
                Return Nothing
            End If
        End Function

        Private Sub __PageInspector_SetTraceData(ByVal parameters As Object())
            ' The method is resolved once when the type loads; when it is Nothing, every trace
            ' call on the page does nothing.
            If __PageInspector_SetTraceDataMethod IsNot Nothing Then
                ' The helper is invoked as a static method, hence the Nothing target.
                __PageInspector_SetTraceDataMethod.Invoke(Nothing, parameters)
            End If
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As LiteralControl
            ' Static markup that precedes the head element; literal text becomes LiteralControl
            ' children rather than server controls.
            Dim ctrl As New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 123, 68, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlTitle
            Dim ctrl As New HtmlTitle()
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 218, 15, False})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlHead
            Dim ctrl As New HtmlHead("head")
            Dim title As HtmlTitle = Me.__BuildControl__control4()
            Dim parser As IParserAccessor = ctrl
            ' Going through IParserAccessor adds the title as a child of the head exactly as the
            ' markup parser would.
            parser.AddParsedSubObject(title)
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 191, 51, False})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 242, 14, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 288, 10, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlupl_configXml() As FileUpload
            Dim ctrl As New FileUpload()
            ' Assigning the code-behind field lets handlers reach the control; the skin is applied
            ' before ID and other properties are set.
            Me.upl_configXml = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "upl_configXml"
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 298, 52, False})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "        <br />" & vbCrLf & "        ")
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 350, 26, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlbtn_request() As Button
            Dim ctrl As New Button()
            ' btn_request is handled with a Handles clause, so assigning the field here is what
            ' attaches btn_request_Click to the button's Click event.
            Me.btn_request = ctrl
            ctrl.ApplyStyleSheetSkin(Me)
            ctrl.ID = "btn_request"
            ' Set after ApplyStyleSheetSkin, so this explicit text takes precedence over any skin
            ' value.
            ctrl.Text = "Request Phone"
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 376, 67, False})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "    ")
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 443, 6, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim ctrl As New HtmlForm()
            Me.form1 = ctrl
            ctrl.ID = "form1"
            ' Children are added in markup order (whitespace, file upload, line break, button,
            ' trailing whitespace), and that order is the order they render in.
            Dim literal1 As LiteralControl = Me.__BuildControl__control6()
            Dim upload As FileUpload
            Dim literal2 As LiteralControl
            Dim button As Button
            Dim literal3 As LiteralControl
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(literal1)
            upload = Me.__BuildControlupl_configXml()
            parser.AddParsedSubObject(upload)
            literal2 = Me.__BuildControl__control7()
            parser.AddParsedSubObject(literal2)
            button = Me.__BuildControlbtn_request()
            parser.AddParsedSubObject(button)
            literal3 = Me.__BuildControl__control8()
            parser.AddParsedSubObject(literal3)
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 256, 200, False})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As LiteralControl
            Dim ctrl As New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
            Me.__PageInspector_SetTraceData(New Object() {ctrl, Nothing, 456, 20, True})
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As simulator_aspx)
            ' Culture is initialized before any control is created, so controls see the request
            ' culture from the start.
            Me.InitializeCulture()
            Dim literal1 As LiteralControl = Me.__BuildControl__control2()
            Dim head As HtmlHead
            Dim literal2 As LiteralControl
            Dim form As HtmlForm
            Dim literal3 As LiteralControl
            ' The page receives its top-level children in document order: leading markup, head,
            ' opening body, form, closing markup.
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(literal1)
            head = Me.__BuildControl__control3()
            parser.AddParsedSubObject(head)
            literal2 = Me.__BuildControl__control5()
            parser.AddParsedSubObject(literal2)
            form = Me.__BuildControlform1()
            parser.AddParsedSubObject(form)
            literal3 = Me.__BuildControl__control9()
            parser.AddParsedSubObject(literal3)
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            ' Base initialization runs first; the tree is then built, so every control exists
            ' before Init events such as Page_Init fire.
            MyBase.FrameworkInitialize()
            Me.__BuildControlTree(Me)
            ' Registers the shared dependency list on each instance.
            Me.AddWrappedFileDependencies(__fileDependencies)
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed value for this page type that the framework uses when handling view state,
            ' so it is the same for every instance.
            Return 1271311717
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
