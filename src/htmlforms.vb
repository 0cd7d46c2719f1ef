Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Runtime.CompilerServices

''' <summary>
''' Builds the HTML pages of the server administration area by reflecting over configuration
''' objects, and writes posted form values back into their fields. Menus, rows and input controls
''' are plain HTML strings concatenated together. The divs and table that htmlform opens are closed
''' in server_admin.
''' </summary>
Module htmlforms
    ''' <summary>
    ''' Appends the current time of day as an extra query parameter, so every generated link URL
    ''' changes with time, e.g. "?acam=03" followed by "&amp;14:05:09".
    ''' </summary>
    Public Function myTimeString() As String
        Return "&" + TimeString
    End Function
    ''' <summary>
    ''' Takes the section name that follows the "rEgIsTeR" marker in the raw request, up to the next
    ''' "?". For example, "GET /server-admin/rEgIsTeRcamClass?acam=01 HTTP/1.1" yields "camClass".
    ''' If the marker is present but no "?" follows it, the ByRef argument keeps whatever the caller
    ''' passed in.
    ''' </summary>
    Public Sub extract_menu(ByVal content As String, ByRef showregister As String)
        Dim httppos = content.IndexOf("HTTP")
        Dim pos As Integer = content.IndexOf("rEgIsTeR")
        ' The marker only counts when it appears before the first "HTTP", i.e. in the request line
        ' rather than in headers or body. If "HTTP" is absent, httppos is -1 and the else branch
        ' clears the section.
        If pos > -1 And pos < httppos Then
            Dim endpos As Integer = content.IndexOf("?", pos + 1)
            If endpos > -1 Then
                ' The offset of 8 skips the marker text itself, which is eight characters long.
                showregister = content.Substring(pos + 8, endpos - pos - 8)
                If debugactive Then logger.write("Admin Register " & showregister)
            End If
        Else
            showregister = ""
        End If

    End Sub
    ''' <summary>
    ''' Assembles the complete admin page: a head with the stylesheet and a translated title, then a
    ''' post form whose action carries the current section, so a submit comes back to the same
    ''' section. After that come the optional message row and the navigation and fields produced by
    ''' htmlform.
    ''' </summary>
    Public Function server_admin(ByVal camnr As Integer, ByVal showregister As String, ByVal msg As String) As String
        If debugactive Then logger.write("server_admin")
        Dim hostinfo = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        Dim ip = hostinfo.AddressList.GetValue(0).ToString
        Dim adminform As String = ""
        Dim adminpage As New System.Text.StringBuilder
        adminpage.Append("<head><link rel=""stylesheet"" type=""text/css"" href=""/admin.css""></style>" & vbCrLf & "<title>Manage " & Projectinfo & " " & System.Net.WebUtility.HtmlEncode(app.Translator.Translate(showregister)) & "</title></head>")


        adminpage.Append("<body>")
        'Showregister provide functions for special fields
        adminpage.Append("<form method=""post"" action=""/server-admin/rEgIsTeR" & System.Net.WebUtility.HtmlEncode(showregister) & "?" & TimeString & """>" & vbCrLf)
        ' Loads the configuration for camnr before app.myData is handed to htmlform, so the form
        ' reflects that camera's settings.
        app.getConfig(camnr)
        adminform = htmlform(app.myData, camnr, showregister)
        ' Any non-empty message becomes a highlighted full-width row placed ahead of the generated
        ' form content.
        If msg > "" Then
            adminpage.Append("<tr><td colspan=3 bgcolor=""FF8888"">" & msg & "</td></tr>")
        End If
        adminpage.Append(adminform)

        ' Closes the table and the content_container and content divs that htmlform opened, then
        ' the form opened above.
        adminpage.Append("</table></div></div></form><p>&nbsp;<br>")

        adminpage.Append("</body>")

        Return adminpage.ToString

    End Function


    'Some definitions to create the form
    Public Function statusrow(ByVal title As String, ByVal item As Object) As String
        statusrow = statusrow(title, item, "")
    End Function
    ''' <summary>
    ''' Emits one three-column row: title, value and help text. Rows alternate between two grey
    ''' shades through static locals that persist across every call in the process. The first call
    ''' ever finds toggle False and uses #DFDFDF, the next uses #EFEFEF, and so on.
    ''' </summary>
    Public Function statusrow(ByVal title As String, ByVal item As Object, ByVal helptext As String) As String
        Static color(1) As String
        Static toggle As Boolean
        Dim bgcolor As String = ""
        ' The colour array is filled lazily on the first call, because static array elements start
        ' out empty.
        If color(0) = "" Then
            color(0) = "#EFEFEF"
            color(1) = "#DFDFDF"
        End If
        If toggle Then
            toggle = Not toggle
            bgcolor = color(0)
        Else
            toggle = Not toggle
            bgcolor = color(1)
        End If

        Dim value As String
        ' The implicit conversion of item to String can fail for arbitrary objects; such values
        ' are shown as an empty cell.
        Try
            value = item
        Catch ex As Exception
            value = ""
        End Try

        ' The save row built in htmlform_cont has "Save to disk" in its title, so it always gets
        ' the yellow background, whatever the alternation state.
        If title.ToLower.IndexOf("save to disk") > -1 Then
            bgcolor = "#FFFF88"
        End If
        Return "<tr><td valign=""top"" align=""right"" bgcolor=""" & bgcolor & """>" & title & "</td><td valign=""top"" bgcolor=""" & bgcolor & """>" & value & "</td><td valign=""top"" bgcolor=""" & bgcolor & """>" & helptext & "</td></tr>" & vbCrLf
    End Function

    ''' <summary>
    ''' Produces a row only when item has content, so an empty control string drops the field from
    ''' the form entirely.
    ''' </summary>
    Public Function adminrow(ByVal title As String, ByVal item As String, ByVal helptext As String) As String

        'row with title , help text

        If item > "" Then
            adminrow = statusrow(title, item, helptext) & vbCrLf
        Else
            adminrow = ""
        End If
    End Function
    ''' <summary>
    ''' Builds a select box with the given default first and preselected, followed by 5 to 100 in
    ''' steps of 5. For def=7 and unit "%", the options are 7% (selected), then 5%, 10% … 100%. A
    ''' default that is a multiple of 5 appears twice.
    ''' </summary>
    Public Function createselectstring(ByVal name As String, ByVal def As Integer, ByVal unit As String) As String
        Dim i As Integer
        Dim strbuild As New System.Text.StringBuilder
        strbuild.Append("<select name=""" + name + """>")
        ' Str puts a leading space before non-negative numbers, and Trim removes it.
        strbuild.Append("<option value=""" & Trim(Str(def)) & """ selected>" & Trim(Str(def)) & unit & vbCrLf)
        For i = 5 To 100 Step 5
            strbuild.Append("<option value=""" & Trim(Str(i)) & """>" & Trim(Str(i)) & unit & vbCrLf)
        Next i
        strbuild.Append("</select>")
        Return strbuild.ToString
    End Function
    ''' <summary>
    ''' Renders an on/off pair with the same name, so the post carries "on" or "off".
    ''' setvalueform_cont treats only "on" as True.
    ''' </summary>
    Private Function createradiobutton(ByVal name As String, ByVal value As Boolean) As String
        If value Then
            createradiobutton = "<input type=""radio"" name=""" & name & """ value=""on"" checked> on" & _
                                                        "<input type=""radio"" name=""" & name & """ value=""off"" > off"
        Else
            createradiobutton = "<input type=""radio"" name=""" & name & """ value=""on"" > on" & _
            "<input type=""radio"" name=""" & name & """ value=""off"" checked> off"
        End If
    End Function
    ''' <summary>
    ''' A real checkbox posts "on" only when it is ticked. When unticked, the name is absent from
    ''' the post.
    ''' </summary>
    Private Function createcheckbox(ByVal name As String, ByVal value As Boolean) As String

        If value Then
            createcheckbox = "<input type=""checkbox"" name=""" & name & """ value=""on"" checked>"
        Else
            createcheckbox = "<input type=""checkbox"" name=""" & name & """ value=""on"" >"
        End If
    End Function
    ''' <summary>
    ''' Chooses the control from a type string. Field types arrive as Type.ToString names such as
    ''' "System.Int32", and the other keywords are passed explicitly by callers. "checkbox", "radio"
    ''' and "System.Boolean" all render the on/off radio pair; only "realcheckbox" gives an actual
    ''' checkbox.
    ''' </summary>
    Public Function createInputElement(ByVal name As String, ByVal value As String, ByVal type As String) As String
        Dim str As String

        'In all cases Value (second parameter) will be a string
        ' The different values are 
        ' Int32, Double, String, Submit, Bool, checkbox
        Select Case type
            Case "text"
                str = createInputElementText(name, value)
            Case "System.Int32"
                str = "<input type=""text"" name=""" & name & """ size=8 maxsize=6 value=""" & System.Net.WebUtility.HtmlEncode(value) & """>"
            Case "System.Double"
                str = "<input type=""text"" name=""" & name & """ size=8 maxsize=6 value=""" & System.Net.WebUtility.HtmlEncode(value) & """>"
            Case "System.String"
                str = "<input type=""text"" name=""" & name & """  size=40 maxsize=250 value=""" & System.Net.WebUtility.HtmlEncode(value) & """>"
            Case "submit"
                str = createInputElementSubmit(name, value)
            Case "checkbox"
                ' CType parses the strings "True" and "False" that Convert.ToString produces for
                ' Boolean fields, as well as the literal "false" used for the save checkbox.
                str = createradiobutton(name, CType(value, Boolean))
            Case "realcheckbox"
                str = createcheckbox(name, CType(value, Boolean))
            Case "radio"
                str = createradiobutton(name, CType(value, Boolean))
            Case "System.Boolean"
                str = createradiobutton(name, CType(value, Boolean))
            Case Else
                ' An unknown type yields visible text rather than an empty string, so adminrow
                ' still shows a row for it.
                str = "create InputElement type unknown"
        End Select
        Return str
    End Function
    Public Function createInputElementText(ByVal name As String, ByVal value As String) As String
        Return "<input type=""text"" name=""" & name & """ value=""" & System.Net.WebUtility.HtmlEncode(value) & """>"
    End Function
    ''' <summary>
    ''' No name attribute is written, so the button itself is not posted as a named field; value
    ''' only becomes its caption.
    ''' </summary>
    Public Function createInputElementSubmit(ByVal name As String, ByVal value As String) As String
        Return "<input type=""submit"" value=""" & value & """>"
    End Function
    ''' <summary>
    ''' Writes one radio button per array element, honouring any lower bound. The element equal to
    ''' selected is checked and shown in bold. An empty array produces only the closing tag.
    ''' </summary>
    Public Function createInputRadios(ByVal name As String, ByVal values() As String, ByVal selected As String) As String
        Dim str As String = ""
        Dim i As Integer
        Dim start As Integer = values.GetLowerBound(0)
        Dim ende As Integer = values.GetUpperBound(0)
        For i = start To ende
            If values(i) = selected Then
                str = str & vbCrLf & "<input type=radio name=""" & name & """ value=""" & values(i) & """ checked><b>" & values(i) & "</b><br>"
            Else
                str = str & vbCrLf & "<input type=radio name=""" & name & """ value=""" & values(i) & """> " & values(i) & "<br>"
            End If
        Next
        str = str & "</select>"
        Return str


    End Function
    ''' <summary>
    ''' Reflects over the public fields of obj. Every field whose type name contains pattern becomes
    ''' a navigation entry named by the text after "pattern." in the type name; for instance, a type
    ''' ending ".camClass" gives "camClass". When register names a section, that field's contents
    ''' are rendered through htmlform_cont.
    ''' </summary>
    Public Function htmlform(ByVal obj As Object, ByVal camnr As Integer, ByVal register As String) As String
        'This function returns a html-formatted form with the structure and the 
        'value of the fields of the object given
        'it calls htmlform_cont to do that
        'if the register is given, it does only give the
        'htmlform_cont of the obj field named register
        'otherwise it gives a menu of the structures

        Dim menu As String = ""
        Dim typ As Type = obj.GetType()

        Dim fields() As FieldInfo = typ.GetFields
        Dim fieldtype As String
        Dim fieldname As String
        Dim field As FieldInfo
        Dim pattern As String = "LogiSphere"
        menu = ""
        Dim registerform As String = ""
        ' The Home link leaves the section empty; Format gives two-digit camera numbers, e.g.
        ' camnr 3 becomes "acam=03".
        menu = menu & "<li><a href=""/server-admin/rEgIsTeR?acam=" & Format(camnr, "00") & myTimeString() & """>Home</a></li> " & vbCrLf
        Try
            For Each field In fields
                'check if the field is in the pattern
                fieldtype = field.FieldType.ToString
                If fieldtype.IndexOf(pattern) > -1 Then
                    ' The +1 skips the dot that separates pattern from the section name.
                    fieldname = fieldtype.Substring(fieldtype.IndexOf(pattern) + pattern.Length + 1)
                    ' For a camera number in range, sections containing ptz, vserver or videosave
                    ' are hidden when a camera URL is set. For any other number (such as -1), only
                    ' sections whose name contains configClass are listed.
                    If camnr > -1 AndAlso camnr <= maxcams Then
                        If app.myData.cam.camurl > "" Then
                            If fieldname.IndexOf("ptz") > -1 Or fieldname.IndexOf("vserver") > -1 Or fieldname.IndexOf("videosave") > -1 Then
                                fieldname = ""
                            End If
                        End If
                    Else
                        If fieldname.IndexOf("configClass") = -1 Then
                            fieldname = ""
                        End If

                    End If

                    ' With no section selected, every visible section is a link. With one
                    ' selected, that entry becomes a plain span and the rest stay links.
                    If register = "" And fieldname > "" Then
                        menu += "<li><a href=""/server-admin/rEgIsTeR" & fieldname & "?acam=" & Format(camnr, "00") & myTimeString() & """>" & app.Translator.Translate(fieldname) & "</a></li> " & vbCrLf
                    ElseIf fieldname > "" Then

                        If fieldname = register Then
                            menu += "<li><span>" & app.Translator.Translate(fieldname) & "</span></li> "
                        Else
                            menu += "<li><a href=""/server-admin/rEgIsTeR" & fieldname & "?acam=" & Format(camnr, "00") & myTimeString() & """>" & app.Translator.Translate(fieldname) & "</a></li> " & vbCrLf
                        End If

                    End If
                End If
                ' The match uses IndexOf on the full type name, so when several fields match, the
                ' one that comes last in the field order supplies the form.
                If register > "" And fieldtype.IndexOf(pattern & "." & register) > -1 Then
                    registerform = htmlform_cont(field.GetValue(obj), camnr, register, True)
                End If
                fieldtype = Nothing
            Next

        Catch ex As Exception
            ' An exception ends the loop, but the menu built so far is still returned.
            If debugactive Then logger.write("error in htmlform " & ex.Message & " " & ex.StackTrace)
        End Try

        If menu > "" Then
            menu = "<ul id=""Navigation"">" & menu & "</ul>"
        End If

        ' Opens the container divs and the table that server_admin closes later. The camera
        ' chooser is appended only on the section-less home view.
        Dim s As String = "<div id=""content_container"">" & menu & _
        "<div id=""content"">" & _
        "<table>" & registerform
        If register = "" Then
            s = s & CamSelection(camnr)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Renders every public field of obj as a labelled row. The "motion" field is recursed into
    ''' with register+"+motion", and its rows are inlined without a save row. Each other field is
    ''' labelled by translating register+"+"+field name. app.formspecial may supply custom HTML;
    ''' otherwise the field type picks a default control.
    ''' </summary>
    Public Function htmlform_cont(ByVal obj As Object, ByVal camnr As Integer, ByVal register As String, ByVal showsave As Boolean) As String
        'This function returns a html-formatted form with all fields and values
        'of the object given
        'it calls htmlform_cont for every field of that type

        Dim content As String = ""
        Dim special As String
        Dim headline As String = ""
        Dim str2 As String = ""
        Dim typ As Type = obj.GetType()
        Dim fldinfo As String = ""
        Dim presave As Boolean = False

        'Get all fields and properties of this object
        Dim fields() As FieldInfo = typ.GetFields

        Dim properties() As PropertyInfo = typ.GetProperties()
        Dim prop As PropertyInfo
        Dim field As FieldInfo
        Dim helptext As String


        Try
            For Each field In fields
                'First check the field name , and if it 
                'a structure another htmlform is called

                If field.Name = "motion" Then
                    headline = ""
                    ' Headline stays empty for motion, so the motion field itself gets no row;
                    ' only its inner fields appear.
                    content = content & htmlform_cont(field.GetValue(obj), camnr, register & "+motion", False)

                Else
                    headline = app.Translator.Translate(register & "+" & field.Name)
                End If


                ' A translated label of three characters or fewer hides the field, so the
                ' translation entries decide which fields are shown.
                If headline.Length > 3 Then
                    Dim fieldtype As String = field.FieldType.ToString
                    helptext = get_helptext(register, field.Name)
                    Try
                        special = ""
                        ' special is cleared before the call, so if formspecial throws it stays
                        ' empty and the default rendering is used instead.
                        special = app.formspecial(obj, camnr, field.Name, Convert.ToString(field.GetValue(obj)), register, helptext)
                    Catch ex As Exception
                        If debugactive Then logger.write("htmlform exception" & ex.Message)
                    End Try
                    If special = "" Then
                        ' Only types whose names contain Int32, Double, String or Bool get a
                        ' default control; fields of other types produce no row unless formspecial
                        ' handles them.
                        If fieldtype.IndexOf("Int32") > -1 Or fieldtype.IndexOf("Double") > -1 Or fieldtype.IndexOf("String") > -1 Then
                            'Only normal input field
                            content = content & adminrow(headline, createInputElement(field.Name, Convert.ToString(field.GetValue(obj)), field.FieldType.ToString), helptext)


                        ElseIf fieldtype.IndexOf("Bool") > -1 Then
                            'normal radiobutton
                            content = content & adminrow(headline, createInputElement(field.Name, Convert.ToString(field.GetValue(obj)), "checkbox"), helptext)

                        End If

                    ElseIf special.IndexOf("<!--") < 0 Then
                        ' A special fragment without "<!--" is a bare control and gets wrapped in
                        ' a standard row. One containing it is inserted as-is, as complete row
                        ' markup.
                        content = content & adminrow(headline, special, helptext)
                    Else
                        content = content & special
                    End If
                    fieldtype = Nothing
                End If
            Next

        Catch ex As Exception
            If debugactive Then logger.write("Error in htmlform_cont " & ex.Message)
        End Try
        Try

            ' Only the top-level call (showsave True) with at least one row adds the save
            ' controls, placed above the fields.
            If showsave And content > "" Then
                content = statusrow("Save to disk" & createInputElement("permanent", "false", "realcheckbox"), createInputElement("Save", "Submit", "submit"), "") & content
                ' Hidden rEgIsTeR and acam inputs travel with the post, telling the handler which
                ' section and camera the values belong to; Trim drops Str's leading space.
                content = "<input type=hidden name=""rEgIsTeR"" value=""" & System.Net.WebUtility.HtmlEncode(register) & """ ><input type=hidden name=""acam"" value=""" & Trim(Str(camnr)) & """>" & vbCrLf & content

                ' Create the menu
                If str2.Length > 0 Then
                    str2 = "<ul id=""Navigation2"">" & str2 & "</ul>"
                    str2 = "<tr><td colspan = ""3"">" & str2 & "</td></tr>"
                End If
            End If
        Catch ex As Exception
            If debugactive Then logger.write("Error in htmlform_cont 2 " & ex.Message)
        End Try

        Return str2 & content
    End Function
    ''' <summary>
    ''' Applies one posted value. It finds the fields of obj whose type name contains
    ''' pattern.register and hands each sub-object to setvalueform_cont. Nothing happens when
    ''' register is empty. Failures are swallowed, feedback comes back only through msg, and the
    ''' return value is always an empty string.
    ''' </summary>
    Public Function setvalueform(ByVal camnr As Integer, ByVal obj As Object, ByVal field As String, ByVal value As String, ByVal register As String, ByRef msg As String) As String
        'this procedure calls setvalueform_cont if the field is not a structure.
        'so the value of test.motion.sensitivity will call this on motion object and call setvalueform_cont on test object

        Dim fld As FieldInfo
        Dim str As String = ""
        Dim pattern As String = "LogiSphere"
        Dim typ As Type = obj.GetType()
        fld = typ.GetField(field)

        If register > "" Then
            Dim fields() As FieldInfo = typ.GetFields
            Dim properties() As PropertyInfo = typ.GetProperties()
            For Each fld In fields
                If fld.FieldType.ToString.IndexOf(pattern & "." & register) > -1 Then
                    Dim str2 = fld.FieldType.ToString.Substring(fld.FieldType.ToString.IndexOf(pattern) + pattern.Length + 1)
                    Try
                        setvalueform_cont(camnr, fld.GetValue(obj), register, field, value, True, msg)
                    Catch ex As Exception

                    End Try
                End If
            Next
        End If
        Return str
    End Function
    ''' <summary>
    ''' Sets the named field on obj from the posted string. If obj has no such field, the lookup
    ''' moves into its "motion" sub-object and tries again there. If neither exists, nothing is
    ''' changed.
    ''' </summary>
    Public Function setvalueform_cont(ByVal camnr As Integer, ByVal obj As Object, ByVal register As String, ByVal field As String, ByVal value As String, ByVal first As Boolean, ByRef msg As String) As String
        'Value is always a string which is set to the correct type

        Dim str As String = ""
        Dim typ As Type = obj.GetType()

        Dim fld As FieldInfo
        fld = typ.GetField(field)
        If fld Is Nothing Then
            fld = typ.GetField("motion")
            If fld Is Nothing Then
                Return str
            Else
                ' This mirrors htmlform_cont, which inlines the motion fields into the parent
                ' form, so their posted names arrive at the parent level.
                Return setvalueform_cont(camnr, fld.GetValue(obj), register, field, value, True, msg)
            End If
        End If

        Try
            ' app.setspecialfield gets the first chance; a True result means it handled the field
            ' and no default conversion happens.
            If app.setspecialfield(obj, camnr, field, value, register, msg) Then Return str
            Dim fieldtype As String = fld.FieldType.ToString
            If fieldtype = "System.Boolean" Then
                Dim myvalue As Boolean = False
                ' Any value other than exactly "on", including "off", stores False.
                If value = "on" Then myvalue = True
                Try
                    fld.SetValue(obj, myvalue)

                Catch ex As Exception
                    If debugactive Then logger.write("Error in setvalueform_cont Boolean field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ElseIf fieldtype = "System.Int32" Then
                ' CInt sits outside the inner Try, so a non-numeric value is caught by the outer
                ' handler and the field keeps its old value. "12" becomes 12, and "12.5" rounds
                ' half to even, giving 12.
                Dim myvalue As Integer = CInt(value)
                Try
                    fld.SetValue(obj, myvalue)
                Catch ex As Exception
                    If debugactive Then logger.write("Error in setvalueform_cont Int32  field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ElseIf fieldtype = "System.Double" Then
                Dim myvalue As Double
                Try
                    ' Val reads the leading numeric part with a period as decimal point,
                    ' regardless of culture: "3.5abc" gives 3.5 and "abc" gives 0.
                    myvalue = Val(value)
                    fld.SetValue(obj, myvalue)
                Catch ex As Exception
                    If debugactive Then logger.write("Error in setvalueform_cont Double  field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
                End Try
            ElseIf fieldtype = "System.String" Then
                Dim myvalue As String
                Try
                    ' Form-encoded posts send spaces as "+", so they are turned back into spaces
                    ' before storing; a literal plus sign therefore cannot be stored.
                    value = value.Replace("+", " ")
                    fld.SetValue(obj, value)
                Catch ex As Exception
                    If debugactive Then logger.write("Error in setvalueform_cont String  field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
                End Try
            Else
                Try
                    ' Convert.ChangeType handles any other type; a string it cannot convert
                    ' throws, and that error is only logged.
                    Dim myvalue As Object = Convert.ChangeType(value, fld.FieldType)
                    fld.SetValue(obj, myvalue)
                Catch ex As Exception
                    If debugactive Then logger.write("Error in setvalueform_cont case else  field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            End If
        Catch ex As Exception
            If debugactive Then logger.write("Error in setvalueform " & fld.FieldType.ToString & " field" & field & " " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Reads help text from data/adminhelp/&lt;register&gt;/&lt;fieldname&gt;.inc under startpath.
    ''' Both the directory and the file path are resolved and must stay inside the adminhelp base
    ''' directory; otherwise an empty string is returned. Every failure path also returns an empty
    ''' string.
    ''' </summary>
    Public Function get_helptext(ByVal register As String, ByVal fieldname As String) As String
        Dim hlp As String = ""
        Dim path As String = ""
        Try

            Dim basedir As String = System.IO.Path.GetFullPath(startpath & "/data/adminhelp/")
            Dim dir As String = startpath & "/data/adminhelp/" & register
            path = dir & "/" & fieldname & ".inc"
            If Not System.IO.Path.GetFullPath(dir).StartsWith(basedir, StringComparison.OrdinalIgnoreCase) OrElse _
               Not System.IO.Path.GetFullPath(path).StartsWith(basedir, StringComparison.OrdinalIgnoreCase) Then
                Return hlp
            End If
            ' The per-section directory is created on demand, even when no help file exists yet.
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            If Not File.Exists(path) Then
                ' When the executable path contains that folder name, an empty placeholder file is
                ' created so the missing help text can be filled in later. Either way the result
                ' is empty.
                If System.Windows.Forms.Application.ExecutablePath.IndexOf("Visual Studio") > -1 Then
                    Dim sr As StreamWriter = New StreamWriter(path)
                    sr.Close()
                    Return hlp
                Else
                    Return hlp
                End If
            End If
            Dim sr2 As StreamReader = New StreamReader(path)
            hlp = sr2.ReadToEnd
            sr2.Close()
            ' An "<onl>" marker in the file is replaced by an online-help icon link for this field
            ' name.
            If hlp.Length > 0 Then
                '<onl> ist the legacy version. Should never appear in local helptext any more.
                hlp = hlp.Replace("<onl>", " &nbsp; <a target=_blank href=""http://onlinehelp.example/en/LogiSphere /onlinehelp/" & fieldname & "_html""><img src=""/img/onlinehelp.jpg"" border=0></a>")
            End If

        Catch ex As Exception
            If debugactive Then logger.write("Error in get_helptext " & ex.Message & " " & ex.StackTrace)
        End Try
        Return hlp
    End Function
    ''' <summary>
    ''' Builds the camera chooser: a list box that posts acam to /server-admin, with every existing
    ''' camera from 0 to maxcams and the current one preselected. For a camera number of 0 or more
    ''' whose camera is active, a preview image linking to that camera's view is shown beside it.
    ''' </summary>
    Public Function CamSelection(ByVal camnr As Integer) As String
        Dim camselect As String = "<table><tr><td height=""20px""></td></tr><tr><td valign=top>" & vbCrLf
        camselect = camselect & "<P>&nbsp;<br><form method=""post"" action=""/server-admin"">" & vbCrLf
        camselect = camselect & "<select name=acam size=" & Str(maxcams) & ">"
        Dim i As Integer
        For i = 0 To maxcams
            ' Empty slots in fvcx are skipped, so camera numbers in the list can have gaps.
            If Not fvcx(i) Is Nothing Then
                If i = camnr Then
                    camselect = camselect & "<option value=""" & Trim(Str(i)) & """ selected>" & fvcx(i).camName & "</option>" & vbCrLf
                Else
                    camselect = camselect & "<option value=""" & Trim(Str(i)) & """>" & fvcx(i).camName & "</option>" & vbCrLf
                End If
            End If
        Next
        camselect = camselect & "</select></p><p><input type=submit value=""" + app.Translator.Translate("Select Camera") + """></p></form>"

        camselect = camselect & "</td><td>"
        If camnr > -1 Then
            ' The thumbnail current<n>.jpg is shown only for active cameras, with the camera name
            ' as alt text.
            If fvcx(camnr).cam_property.active Then
                camselect = camselect & "<a target=""_blank"" href=""" & config_property.LogiSphereURL & "/?cam=" & Trim(Str(camnr)) & """><img src=""../current" & Trim(Str(camnr)) & ".jpg"" alt=""" & fvcx(camnr).camName & """ ></a>"
            End If
        End If
        camselect = camselect & "</td></tr></table>"
        Return camselect
    End Function

End Module
