' Builds and renders a medication sheet page in ASP.NET from a fixed control tree: a head with
' title, meta and stylesheet links, then a form with a print toolbar, an empty server div, a
' "DRUGS OMITTED" heading and a repeater that prints one table row per omitted drug.
' FrameworkInitialize sets up the shared string resource first, then builds the tree from the
' builder methods, which link into one another, and each builder stores its control in the
' matching inherited field. Large static markup comes from the string resource by offset and
' length: head 0–3511, repeater header 3511–4743, form 4743–5033. These ranges are back to back,
' so one must not change without the next. The head's render method also places the CallFrom
' request value into an inline script.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class ns_medicationsheet_aspx
        Inherits Global.NS_MedicationSheet

        ''' <summary>
        ''' Shared across all instances. The first constructor sets these three together, and later
        ''' instances reuse the resource and dependency list without reading them again.
        ''' </summary>
        Private Shared __initialized As Boolean
        Private Shared __stringResource As Object
        Private Shared __fileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            ' Set before the shared setup below, which reads the page's own resource and file
            ' dependencies.
            Me.AppRelativeVirtualPath = "~/NS/MedicationSheet.aspx"
            If Not __initialized Then
                __stringResource = Me.ReadStringResource()
                Dim dependencies(1) As String
                dependencies(0) = "~/NS/MedicationSheet.aspx"
                dependencies(1) = "~/NS/MedicationSheet.aspx.vb"
                __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
                __initialized = True
            End If
            ' Runs on every instance. ScriptTimeout is in seconds, so this long limit applies to
            ' each request this page serves.
            Me.Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' False means handlers such as Page_Load are not attached by their names, so the inherited
        ''' class must attach any page events itself.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control3() As HtmlTitle
            Dim ctrl As HtmlTitle = New HtmlTitle()
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl("Medication Sheet"))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control4() As HtmlMeta
            Dim ctrl As HtmlMeta = New HtmlMeta()
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("http-equiv", "Content-Type")
            ctrl.Content = "text/html; charset=utf-8"
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control5() As HtmlLink
            Dim ctrl As HtmlLink = New HtmlLink()
            ctrl.Href = "../css/EMRStyle.css"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control6() As HtmlLink
            Dim ctrl As HtmlLink = New HtmlLink()
            ctrl.Href = "../CSS/StyleReport.css"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control7() As HtmlLink
            Dim ctrl As HtmlLink = New HtmlLink()
            ctrl.Href = "../css/EMRPatientRecord.css"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control8() As HtmlLink
            Dim ctrl As HtmlLink = New HtmlLink()
            ctrl.Href = "../css/NSStyle.css"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("type", "text/css")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control9() As HtmlLink
            Dim ctrl As HtmlLink = New HtmlLink()
            ctrl.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control2() As HtmlHead
            ' Children are added in a fixed order: title, meta, then five links. The render method
            ' below reads them by position 0–6, so any added, removed or reordered child must be
            ' matched there.
            Dim ctrl As HtmlHead = New HtmlHead("head")
            Dim title As HtmlTitle = __BuildControl__control3()
            Dim meta As HtmlMeta
            Dim link1, link2, link3, link4, link5 As HtmlLink
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(title)
            meta = __BuildControl__control4()
            parser.AddParsedSubObject(meta)
            link1 = __BuildControl__control5()
            parser.AddParsedSubObject(link1)
            link2 = __BuildControl__control6()
            parser.AddParsedSubObject(link2)
            link3 = __BuildControl__control7()
            parser.AddParsedSubObject(link3)
            link4 = __BuildControl__control8()
            parser.AddParsedSubObject(link4)
            link5 = __BuildControl__control9()
            parser.AddParsedSubObject(link5)
            ' A custom render delegate replaces default child rendering so the inline script can
            ' follow the links.
            ctrl.SetRenderMethodDelegate(New RenderMethod(AddressOf __Render__control2))
            Return ctrl
        End Function

        Private Sub __Render__control2(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
            ' Positions match the order from __BuildControl__control2: 0 is the title, 1 the meta
            ' tag and 2–6 the five stylesheet links.
            parameterContainer.Controls(0).RenderControl(__w)
            parameterContainer.Controls(1).RenderControl(__w)
            parameterContainer.Controls(2).RenderControl(__w)
            parameterContainer.Controls(3).RenderControl(__w)
            parameterContainer.Controls(4).RenderControl(__w)
            parameterContainer.Controls(5).RenderControl(__w)
            parameterContainer.Controls(6).RenderControl(__w)
            ' Writes the first 3511 characters of the string resource. The next part of the script
            ' depends on this text ending inside a quoted script string.
            Me.WriteUTF8ResourceString(__w, 0, 3511, True)
            ' JavaScriptStringEncode escapes quotes and similar characters, so the raw query or
            ' form value cannot end the quoted script string early. A missing CallFrom comes out
            ' as empty text.
            __w.Write(HttpUtility.JavaScriptStringEncode(Me.Request("CallFrom")))
            ' When CallFrom equals "PR", the script hides the title display and close button and
            ' removes the top margin of PGBorder.
            __w.Write("' == ""PR"") {" & vbCrLf & "                $('.TitleDisplay,#imgbtnclose').hide();" & vbCrLf & "                $('#PGBorder').css({ 'margin-top': '0px' });" & vbCrLf & "            }" & vbCrLf & "        });" & vbCrLf & "    </script>" & vbCrLf)
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlimgPrint() As HtmlImage
            Dim ctrl As HtmlImage = New HtmlImage()
            Me.imgPrint = ctrl
            ctrl.Src = "../Img/Icon_Print.jpg"
            ctrl.Alt = "Print"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("title", "Print Report")
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("style", "border: none;")
            ctrl.ID = "imgPrint"
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControldivMedication() As HtmlGenericControl
            Dim ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.divMedication = ctrl
            ctrl.ID = "divMedication"
            Dim parser As IParserAccessor = ctrl
            ' Holds only whitespace as parsed, so any content in this div comes from code that
            ' uses the divMedication field.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlDivOmitList() As HtmlGenericControl
            Dim ctrl As HtmlGenericControl = New HtmlGenericControl("div")
            Me.DivOmitList = ctrl
            ctrl.ID = "DivOmitList"
            DirectCast(ctrl, IAttributeAccessor).SetAttribute("style", "text-align: center; font-weight: bold;color:red")
            Dim parser As IParserAccessor = ctrl
            parser.AddParsedSubObject(New LiteralControl("DRUGS OMITTED"))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control10(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            ' Header template markup is resource characters 3511 to 4742, directly after the head
            ' block.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3511, 1232, True))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControl__control12() As DataBoundLiteralControl
            ' Eight static strings wrap seven bound values. Output alternates static 0, bound 0,
            ' static 1 and so on, ending with static 7, which gives nine cells per row, two of
            ' them always empty.
            Dim ctrl As DataBoundLiteralControl = New DataBoundLiteralControl(8, 7)
            ctrl.TemplateControl = Me
            ctrl.SetStaticString(0, vbCrLf & "                    <tr class=""TableData"">" & vbCrLf & "                        <td>")
            ctrl.SetStaticString(1, "</td>" & vbCrLf & "                         <td>")
            ctrl.SetStaticString(2, "</td>" & vbCrLf & "                        <td>")
            ctrl.SetStaticString(3, "</td>" & vbCrLf & "                    " & vbCrLf & "                        <td style=""text-align:left;white-space: pre-wrap;word-break: break-word;"">")
            ctrl.SetStaticString(4, "</td>" & vbCrLf & "                        <td style=""text-align:left;white-space: pre-wrap;word-break: break-word;"">")
            ctrl.SetStaticString(5, "</td>" & vbCrLf & "                        <td style=""text-align:left;white-space: pre-wrap;word-break: break-word;"">")
            ctrl.SetStaticString(6, "</td>" & vbCrLf & "                        <td></td>" & vbCrLf & "                        <td style=""text-align:left;white-space: pre-wrap;word-break: break-word;"">")
            ctrl.SetStaticString(7, "</td>" & vbCrLf & "                        <td></td>" & vbCrLf & "                    </tr>" & vbCrLf & "                ")
            AddHandler ctrl.DataBinding, AddressOf __DataBind__control12
            Return ctrl
        End Function

        ''' <summary>
        ''' Runs once per repeater item during DataBind and fills the seven value slots from the
        ''' current row.
        ''' </summary>
        Public Sub __DataBind__control12(ByVal sender As Object, ByVal e As EventArgs)
            Dim container As RepeaterItem
            Dim target As DataBoundLiteralControl = DirectCast(sender, DataBoundLiteralControl)
            ' The cast assumes the literal sits directly inside a RepeaterItem, which holds
            ' because it is built only from the item template.
            container = DirectCast(target.BindingContainer, RepeaterItem)
            ' ItemIndex starts at zero, so the third item shows row number 3.
            target.SetDataBoundString(0, Convert.ToString(container.ItemIndex + 1, System.Globalization.CultureInfo.CurrentCulture))
            ' Format with a custom pattern yields day/month/two-digit year and a 24-hour time.
            ' Columns read by name, so the data source must supply each named column.
            target.SetDataBoundString(1, Convert.ToString(Format(container.DataItem("PTD_DATETIME"), "dd/MM/yy HH:mm"), System.Globalization.CultureInfo.CurrentCulture))
            target.SetDataBoundString(2, Convert.ToString(Format(container.DataItem("PTD_OMITTIME"), "dd/MM/yy HH:mm"), System.Globalization.CultureInfo.CurrentCulture))
            ' Convert.ToString turns a database null into an empty string, so missing text leaves
            ' the cell blank.
            target.SetDataBoundString(3, Convert.ToString(container.DataItem("ITC_DESC"), System.Globalization.CultureInfo.CurrentCulture))
            target.SetDataBoundString(4, Convert.ToString(container.DataItem("RMC_DESC"), System.Globalization.CultureInfo.CurrentCulture))
            target.SetDataBoundString(5, Convert.ToString(container.DataItem("OMITUSER"), System.Globalization.CultureInfo.CurrentCulture))
            target.SetDataBoundString(6, Convert.ToString(container.DataItem("DOC_NAME"), System.Globalization.CultureInfo.CurrentCulture))
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control11(ByVal __ctrl As Control)
            Dim literal As DataBoundLiteralControl = __BuildControl__control12()
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(literal)
        End Sub

        <DebuggerNonUserCode()>
        Private Sub __BuildControl__control13(ByVal __ctrl As Control)
            Dim parser As IParserAccessor = __ctrl
            ' Writes the closing table tag after the last item, so header, rows and footer render
            ' as one table.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    </table>" & vbCrLf & "                "))
        End Sub

        <DebuggerNonUserCode()>
        Private Function __BuildControlrptDrugsOmitted() As Repeater
            Dim ctrl As Repeater = New Repeater()
            Me.rptDrugsOmitted = ctrl
            ' Each template is built again per header, item and footer instance through these
            ' delegates, not once per repeater.
            ctrl.HeaderTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control10))
            ctrl.ItemTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control11))
            ctrl.FooterTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControl__control13))
            ctrl.ID = "rptDrugsOmitted"
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Function __BuildControlform1() As HtmlForm
            Dim ctrl As HtmlForm = New HtmlForm()
            Me.form1 = ctrl
            ctrl.ID = "form1"
            Dim image As HtmlImage
            Dim medicationDiv, omitListDiv As HtmlGenericControl
            Dim repeater As Repeater
            Dim parser As IParserAccessor = ctrl
            ' The print link only calls window.print(), so the printout is whatever the browser
            ' shows, styled by the linked stylesheets.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <div id=""divTools"" class=""tblReportTools"" style=""vertical-align: middle; position: fixed; right: 1%; top: 42px;"">" & vbCrLf & "            <a href=""javascript:window.print();"">" & vbCrLf & "                "))
            image = __BuildControlimgPrint()
            parser.AddParsedSubObject(image)
            ' Form markup after the print image is resource characters 4743 to 5032.
            parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4743, 290, True))
            medicationDiv = __BuildControldivMedication()
            parser.AddParsedSubObject(medicationDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "            <br />" & vbCrLf & "            "))
            omitListDiv = __BuildControlDivOmitList()
            parser.AddParsedSubObject(omitListDiv)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
            repeater = __BuildControlrptDrugsOmitted()
            parser.AddParsedSubObject(repeater)
            ' Closes a div opened inside the resource-based markup above, not one created in this
            ' method.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "        </div>" & vbCrLf & "    "))
            Return ctrl
        End Function

        <DebuggerNonUserCode()>
        Private Sub __BuildControlTree(ByVal __ctrl As ns_medicationsheet_aspx)
            ' Runs before any child is built, so culture-dependent work later in the request, such
            ' as CurrentCulture in data binding, sees the page's culture.
            Me.InitializeCulture()
            Dim head As HtmlHead
            Dim form As HtmlForm
            Dim parser As IParserAccessor = __ctrl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            head = __BuildControl__control2()
            parser.AddParsedSubObject(head)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            form = __BuildControlform1()
            parser.AddParsedSubObject(form)
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' Must come before the tree is built, because resource-based literals and the head's
            ' render method read from this pointer.
            Me.SetStringResourcePointer(__stringResource, 0)
            Me.__BuildControlTree(Me)
            Me.AddWrappedFileDependencies(__fileDependencies)
            ' Turns on request validation, so later reads of form, query string or cookie values
            ' are checked for markup-like input and throw if it is found. The CallFrom read in the
            ' head render falls under this.
            Me.Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' Returns a fixed value, so every instance of this page type reports the same hash to
            ' the framework.
            Return -45311585
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' Hands the whole request pipeline to the base page unchanged.
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
