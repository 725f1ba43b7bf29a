Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
    <Global.System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class theatre_theatrebookingappointmnets_aspx
        Inherits Global.Theatre_TheatreBookingAppointmnets

        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/Theatre/TheatreBookingAppointmnets.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                Dim dependencies As String() = New String(1) {}
                dependencies(0) = "~/Theatre/TheatreBookingAppointmnets.aspx"
                dependencies(1) = "~/Theatre/TheatreBookingAppointmnets.aspx.vb"
                __fileDependencies = GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlTitle
            Dim titleControl As New HtmlTitle()
            Return titleControl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../css/EMRStyle.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/EMRPatientRecord.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "css/TheatreStyle.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim link As New HtmlLink()
            link.Href = "../CSS/bluestyle.css"
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            Dim headControl As New HtmlHead("head")
            Dim titleControl As HtmlTitle = __BuildControl__control3()
            Dim emrStyleLink, patientRecordLink, theatreStyleLink, jqueryUiLink, blueStyleLink As HtmlLink
            Dim parser As IParserAccessor = headControl
            parser.AddParsedSubObject(titleControl)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-ui-1.10.0.custom.js""></script>" & vbCrLf & "    "))
            emrStyleLink = __BuildControl__control4()
            parser.AddParsedSubObject(emrStyleLink)
            patientRecordLink = __BuildControl__control5()
            parser.AddParsedSubObject(patientRecordLink)
            theatreStyleLink = __BuildControl__control6()
            parser.AddParsedSubObject(theatreStyleLink)
            jqueryUiLink = __BuildControl__control7()
            parser.AddParsedSubObject(jqueryUiLink)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/Consultation.js""></script>" & vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery.dataTables.js""></script>" & vbCrLf & "    "))
            blueStyleLink = __BuildControl__control8()
            parser.AddParsedSubObject(blueStyleLink)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 4038, True))
            Return headControl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhidCurDate() As HtmlInputHidden
            Dim hiddenInput As New HtmlInputHidden()
            hidCurDate = hiddenInput
            CType(hiddenInput, IAttributeAccessor).SetAttribute("type", "hidden")
            hiddenInput.ID = "hidCurDate"
            Return hiddenInput
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhidAlloutlet() As HtmlInputHidden
            Dim hiddenInput As New HtmlInputHidden()
            hidAlloutlet = hiddenInput
            CType(hiddenInput, IAttributeAccessor).SetAttribute("type", "hidden")
            hiddenInput.ID = "hidAlloutlet"
            Return hiddenInput
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlhidRemarkNeeded() As HtmlInputHidden
            Dim hiddenInput As New HtmlInputHidden()
            hidRemarkNeeded = hiddenInput
            CType(hiddenInput, IAttributeAccessor).SetAttribute("type", "hidden")
            hiddenInput.ID = "hidRemarkNeeded"
            Return hiddenInput
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As theatre_theatrebookingappointmnets_aspx)
            InitializeCulture()
            Dim headControl As HtmlHead
            Dim curDateInput, allOutletInput, remarkNeededInput As HtmlInputHidden
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            headControl = __BuildControl__control2()
            parser.AddParsedSubObject(headControl)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            curDateInput = __BuildControlhidCurDate()
            parser.AddParsedSubObject(curDateInput)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            allOutletInput = __BuildControlhidAlloutlet()
            parser.AddParsedSubObject(allOutletInput)
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4038, 301, True))
            remarkNeededInput = __BuildControlhidRemarkNeeded()
            parser.AddParsedSubObject(remarkNeededInput)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div id=""divResources"" class=""Error"" style=""display: none; font-weight: bold;"">" & vbCrLf & "    </div>" & vbCrLf & "    <div id=""divErrorMessage"" style="""">" & vbCrLf & "    </div>" & vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(__stringResource, 0)
            __BuildControlTree(Me)
            AddWrappedFileDependencies(__fileDependencies)
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return -597374105
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
