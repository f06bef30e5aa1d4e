' Translates the texts of Windows Forms controls, Office ribbon controls, ribbon XML and
' standalone strings from key=value language files, and can write the current texts back out as a
' new language file. Two shared, case-insensitive dictionaries hold all the state: one holds the
' loaded language, and the other holds the original texts captured before they were first
' replaced, so switching languages can restore them. Load(prefix, culture) fills the loaded
' dictionary, and the form, ribbon, XML and string lookups read from it afterwards. The form and
' ribbon walkers visit each control and pass it to a load or save handler through a delegate. Keys
' look like container.control.property or String.name, and line breaks are stored in files as the
' literal text \r\n.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Text
Imports System.Xml

Public NotInheritable Class LocalizationManager
    ''' <summary>
    ''' Original texts. This holds each control property's value as it was before a loaded
    ''' translation first replaced it, plus defaults registered through AddString. Lookups fall back
    ''' to it when the loaded language has no entry.
    ''' </summary>
    Private Shared dicDefault As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Entries of the current language. Load clears and refills it from a file. The save walkers
    ''' and SaveRibbonXmlTranslation also add to it, and Save writes it out. Values keep \r\n as
    ''' literal text until they are applied.
    ''' </summary>
    Private Shared dicLoaded As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys of unnamed column headers, taken from their text when first seen.
    ''' </summary>
    Private Shared columnHeaderKeys As New ConditionalWeakTable(Of Object, String)()

    ''' <summary>
    ''' The class is only a holder for shared members, so it cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Public Fields"
    ''' <summary>
    ''' Culture last passed to Load. Save uses its two-letter language code to name the output file.
    ''' </summary>
    Public Shared Property CultureInfo As New CultureInfo("EN-US")
    ''' <summary>
    ''' Folder that holds the language files. It is read by AvailableInterfaceCultures, Load and
    ''' Save.
    ''' </summary>
    Public Shared Property Path As String = Application.StartupPath

    ''' <summary>
    ''' Parses a culture name and falls back when parsing fails. An empty name or one the runtime
    ''' rejects (for example "xx-bogus", which raises CultureNotFoundException) returns
    ''' defaultCultureInfo, or en-US when that is Nothing as well.
    ''' </summary>
    Shared Function GetCultureInfoByName(name As String, defaultCultureInfo As CultureInfo) As CultureInfo
        Try
            If Not String.IsNullOrEmpty(name) Then
                Return New CultureInfo(name)
            End If
        Catch e As CultureNotFoundException
        Catch e As ArgumentNullException
        End Try
        If defaultCultureInfo IsNot Nothing Then
            Return defaultCultureInfo
        End If
        Return New CultureInfo("en-US")
    End Function

    ''' <summary>
    ''' Lists the neutral cultures that have a language file in Path. A culture matches when prefix
    ''' plus either its full name or its two-letter code plus ".txt" exists. For example, with
    ''' prefix "app_", a file "app_de.txt" adds the neutral "de" culture. English is always included
    ''' because it needs no file.
    ''' </summary>
    Shared Function AvailableInterfaceCultures(prefix As String) As IList(Of CultureInfo)
        Dim cultureList As New List(Of CultureInfo)()

        ' File names are collected once into a case-insensitive set, so each culture check is a
        ' lookup rather than another directory scan.
        Dim fileNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim dir = New DirectoryInfo(_Path)
        For Each file In dir.GetFiles(prefix + "*" + ".txt")
            fileNames.Add(file.Name)
        Next

        For Each ci In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
            If fileNames.Contains(prefix + ci.Name + ".txt") OrElse fileNames.Contains(prefix + ci.TwoLetterISOLanguageName + ".txt") OrElse ci.TwoLetterISOLanguageName = "en" Then
                If Not cultureList.Contains(ci) Then
                    cultureList.Add(ci)
                End If
            End If
        Next
        Return cultureList
    End Function

    ''' <summary>
    ''' Returns the distinct cultures of the input languages installed in Windows. Two keyboard
    ''' layouts that share a culture give a single entry.
    ''' </summary>
    Shared Function InstalledCultures() As IList(Of CultureInfo)
        Dim cultureList As New List(Of CultureInfo)()
        For Each language As InputLanguage In InputLanguage.InstalledInputLanguages
            If Not cultureList.Contains(language.Culture) Then
                cultureList.Add(language.Culture)
            End If
        Next
        Return cultureList
    End Function

    ''' <summary>
    ''' Switches the current culture and loads its language file. The culture is stored and the old
    ''' entries are cleared before the file is searched for, so when no file exists the loaded
    ''' dictionary stays empty and lookups fall back to the original texts.
    ''' </summary>
    Public Shared Sub Load(prefix As String, cultureInfo As CultureInfo)
        LocalizationManager._CultureInfo = cultureInfo

        dicLoaded.Clear()
        Dim fileName As String
        ' The specific culture file is tried first, then the neutral one. For de-DE that means
        ' prefix+"de-DE.txt", then prefix+"de.txt".
        If File.Exists(Path + "\" + prefix + _CultureInfo.Name + ".txt") Then
            fileName = Path + "\" + prefix + _CultureInfo.Name + ".txt"
        ElseIf File.Exists(Path + "\" + prefix + _CultureInfo.TwoLetterISOLanguageName + ".txt") Then
            fileName = Path + "\" + prefix + _CultureInfo.TwoLetterISOLanguageName + ".txt"
        Else
            Return
        End If
        Dim sep As Char() = {"="c}
        Dim s As String() = Nothing
        Try
            ' The final True lets a byte-order mark override the UTF-8 default.
            Using reader As New StreamReader(fileName, Encoding.UTF8, True)
                Do While reader.Peek() >= 0
                    ' The split stops at the first "=", so "Form1.btnOk.Text=A=B" keeps "A=B" as
                    ' the value. Lines without "=" give one element and are skipped.
                    s = reader.ReadLine().Split(sep, 2)
                    ' Lines starting with ";" are comments. A key that repeats later in the file
                    ' overwrites the earlier value.
                    If s.Length > 1 And Not s(0).StartsWith(";", StringComparison.Ordinal) Then
                        ' The literal four-character sequence \r\n in the file becomes a real line
                        ' break here.
                        dicLoaded(s(0)) = s(1).Replace("\r\n", vbCrLf)
                    End If
                Loop
            End Using
        Catch e As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Writes a combined language file. Loaded entries come first, then every original text that
    ''' the loaded set lacks, so the output covers every known key. Entries with empty values are
    ''' dropped.
    ''' </summary>
    Public Shared Sub Save()
        Dim lines As New List(Of String)
        For Each kvp In dicLoaded
            If Not String.IsNullOrEmpty(kvp.Value) Then
                ' Each kind of line break (CRLF, lone CR, lone LF) is turned back into the literal
                ' \r\n, so every entry stays on one line of the file.
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", kvp.Key, kvp.Value.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r\n").Replace(vbLf, "\r\n")))
            End If
        Next

        For Each kvp In dicDefault
            If Not dicLoaded.ContainsKey(kvp.Key) AndAlso Not String.IsNullOrEmpty(kvp.Value) Then
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", kvp.Key, kvp.Value.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r\n").Replace(vbLf, "\r\n")))
            End If
        Next

        ' Sorting groups keys by form or ribbon name and makes the output order independent of
        ' dictionary order.
        lines.Sort()

        ' The output goes to Path\<two-letter code>_new.txt, next to the files Load reads.
        Dim fileName = Path + "\" + CultureInfo.TwoLetterISOLanguageName + "_new.txt"
        Try
            File.WriteAllLines(fileName, lines, Encoding.UTF8)
        Catch e As IOException
            ' The message text is registered as a default first, so GetString can later find it
            ' under String.SaveLanguageFileError.
            AddString("SaveLanguageFileError", "It is an error due the saving of the language file\r\n{0}")
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "SaveLanguageFile")
        End Try
    End Sub

#End Region

#Region "Form"
    ''' <summary>
    ''' Action applied to one localizable property. The same tree walk serves both loading and
    ''' saving by swapping this handler.
    ''' </summary>
    Private Delegate Sub ApplyFormFunc(formName As String, control As Object, propertyName As String)

    ''' <summary>
    ''' Walks a control tree by runtime type name. The first Select chooses which properties of the
    ''' control to pass to func. List and grid controls hand their columns to func and return early
    ''' without visiting child controls. The long list of containers and input controls has no
    ''' translated property, but they still reach the child walk below. An unknown type shows a
    ''' message box with its name. The second Select then recurses into tool strip items, menu
    ''' drop-down items or child controls. Members are called late-bound because control is typed
    ''' Object.
    ''' </summary>
    Private Shared Sub ApplyForm(formName As String, control As Object, func As ApplyFormFunc)
        Select Case control.GetType().ToString()
            Case "System.Windows.Forms.Button", "System.Windows.Forms.CheckBox", "System.Windows.Forms.RadioButton", "System.Windows.Forms.Label", "System.Windows.Forms.GroupBox", "System.Windows.Forms.TabPage", "System.Windows.Forms.LinkLabel", "System.Windows.Forms.ToolStripMenuItem", "System.Windows.Forms.ToolStripButton", "System.Windows.Forms.ToolStripStatusLabel"
                For Each propertyName In {"Text"}
                    func(formName, control, propertyName)
                Next

            Case "System.Windows.Forms.ListView"
                For Each column In DirectCast(control, ListView).Columns
                    ApplyForm(formName, column, func)
                Next
                Return

            Case "System.Windows.Forms.ColumnHeader"
                For Each propertyName In {"Text"}
                    func(formName, control, propertyName)
                Next
                Return

            Case "System.Windows.Forms.DataGridView"
                For Each column In DirectCast(control, DataGridView).Columns
                    ApplyForm(formName, column, func)
                Next
                Return

            Case "System.Windows.Forms.DataGridViewButtonColumn", "System.Windows.Forms.DataGridViewCheckBoxColumn", "System.Windows.Forms.DataGridViewComboBoxColumn", "System.Windows.Forms.DataGridViewImageColumn", "System.Windows.Forms.DataGridViewLinkColumn", "System.Windows.Forms.DataGridViewTextBoxColumn", "SaveToDB.Forms.DataGridViewComboBoxColumnEdit", "Galtario.Core.DataGridViewAutoFilterTextBoxColumn"
                For Each propertyName In {"HeaderText"}
                    func(formName, control, propertyName)
                Next
                Return

            Case "System.Windows.Forms.Panel", "System.Windows.Forms.FlowLayoutPanel", "System.Windows.Forms.TextBox", "Galtario.Core.TextBoxEx", "Galtario.Core.TextBoxSizable", "System.Windows.Forms.MaskedTextBox", "System.Windows.Forms.ComboBox", "System.Windows.Forms.ListBox", "System.Windows.Forms.MonthCalendar", "System.Windows.Forms.TabControl", "System.Windows.Forms.SplitContainer", "System.Windows.Forms.SplitterPanel", "System.Windows.Forms.VScrollBar", "System.Windows.Forms.HScrollBar", "System.Windows.Forms.TableLayoutPanel", "System.Windows.Forms.PictureBox", "SaveToDB.PictureBoxEx", "System.Windows.Forms.TrackBar", "System.Windows.Forms.WebBrowser", "System.Windows.Forms.MenuStrip", "System.Windows.Forms.ToolStrip", "Galtario.Core.ToolStripEx", "RealTimeToDB.ToolStripEx", "System.Windows.Forms.ToolStripContainer", "System.Windows.Forms.ToolStripContentPanel", "System.Windows.Forms.ToolStripComboBox", "System.Windows.Forms.ToolStripPanel", "System.Windows.Forms.ToolStripSeparator", "System.Windows.Forms.StatusStrip", "Microsoft.VisualBasic.PowerPacks.ShapeContainer"
            Case Else
                ' Only classes derived directly from Form match here, because the check looks at
                ' the immediate base type's name.
                If control.GetType().BaseType.ToString = "System.Windows.Forms.Form" Then
                    For Each propertyName In {"Text"}
                        func(formName, control, propertyName)
                    Next
                ElseIf TypeOf control Is System.Windows.Forms.UserControl Then
                    For Each propertyName In {"Text"}
                        func(formName, control, propertyName)
                    Next
                Else
                    Try
                        ' Reading Name late-bound throws for objects that have no such member, so
                        ' the fallback message shows only the type.
                        MsgBox(formName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
                    Catch ex As Exception
                        MsgBox(formName & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
                    End Try
                End If
        End Select

        Select Case control.GetType().ToString()
            Case "System.Windows.Forms.MenuStrip", "System.Windows.Forms.ToolStrip"
                For Each item In control.Items
                    ApplyForm(formName, item, func)
                Next

            Case "System.Windows.Forms.ToolStripMenuItem"
                For Each item In control.DropDownItems
                    ApplyForm(formName, item, func)
                Next
            ' These tool strip items have no children, so the walk stops at them.
            Case "System.Windows.Forms.ToolStripButton", "System.Windows.Forms.ToolStripStatusLabel", "System.Windows.Forms.ToolStripSeparator", "System.Windows.Forms.ToolStripComboBox"
            Case Else
                For Each child In control.Controls
                    ApplyForm(formName, child, func)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Applies the loaded text to one property. On the first override, the current value is copied
    ''' into the defaults, so a later Load with no entry for this key puts the design-time text
    ''' back. With no loaded entry but a stored default, the default is restored. Visiting the same
    ''' control twice only sets the same value again.
    ''' </summary>
    Private Shared Sub ApplyFormLoad(formName As String, control As Object, propertyName As String)
        Dim key As String = control.Name
        If key.Contains("Copyright") Then Return

        Dim fullKey As String = formName + "." + key + "." + propertyName
        If String.IsNullOrEmpty(key) Then
            Select Case control.GetType().ToString()
                Case "System.Windows.Forms.ColumnHeader"
                    ' Unnamed column headers are keyed by their text when first seen, e.g.
                    ' "MainForm.ColumnHeaderName.Text".
                    Dim headerKey As String = Nothing
                    ' The cache keeps the key stable after translation changes the header text.
                    ' Without it, a second load would build its key from the translated text and
                    ' miss the entry. The weak table lets headers be collected along with their
                    ' ListView.
                    If Not columnHeaderKeys.TryGetValue(control, headerKey) Then
                        headerKey = formName & ".ColumnHeader" & control.Text & "." & propertyName
                        columnHeaderKeys.Add(control, headerKey)
                    End If
                    fullKey = headerKey
            End Select
        End If

        Dim value As String = Nothing
        If dicLoaded.TryGetValue(fullKey, value) Then
            If Not dicDefault.ContainsKey(fullKey) Then
                Dim oldValue = CallByName(control, propertyName, CallType.Get)
                dicDefault(fullKey) = oldValue.ToString()
            End If
            CallByName(control, propertyName, CallType.Let, value)
            Return
        End If

        If dicDefault.TryGetValue(fullKey, value) Then
            CallByName(control, propertyName, CallType.Let, value)
        End If
    End Sub

    ''' <summary>
    ''' Records the current text of a property under its key, but only when the loaded set does not
    ''' already have it. Translations already present are therefore kept, and the walk only fills in
    ''' texts that are missing.
    ''' </summary>
    Private Shared Sub ApplyFormSave(formName As String, control As Object, propertyName As String)
        Dim key As String = control.Name
        If key.Contains("Copyright") Then Return

        Dim fullKey As String = formName + "." + key + "." + propertyName
        If String.IsNullOrEmpty(key) Then
            Select Case control.GetType().ToString()
                Case "System.Windows.Forms.ColumnHeader"
                    ' TryGetValue writes the cached key into fullKey when found. Otherwise the key
                    ' is rebuilt from the current header text, without caching it.
                    If Not columnHeaderKeys.TryGetValue(control, fullKey) Then fullKey = formName & ".ColumnHeader" & control.Text & "." & propertyName
            End Select
        End If

        If Not dicLoaded.ContainsKey(fullKey) Then
            Dim value = CallByName(control, propertyName, CallType.Get)
            ' Line breaks are turned into the literal \r\n, as in the file format.
            dicLoaded(fullKey) = value.ToString().Replace(vbCrLf, "\r\n")
        End If
    End Sub


    ''' <summary>
    ''' The form itself is walked, which already recurses into its controls, and then each top-level
    ''' control is walked again. The second pass finds the keys already handled and leaves the
    ''' result unchanged.
    ''' </summary>
    Public Shared Sub Load(form As Form)
        If form Is Nothing Then Return
        ApplyForm(form.Name, form, AddressOf ApplyFormLoad)
        For Each control In form.Controls
            ApplyForm(form.Name, control, AddressOf ApplyFormLoad)
        Next

    End Sub

    ''' <summary>
    ''' Collects the form's current texts into the loaded set, ready for Save to write as a language
    ''' file.
    ''' </summary>
    Public Shared Sub Save(form As Form)
        If form Is Nothing Then Return
        ApplyForm(form.Name, form, AddressOf ApplyFormSave)
        For Each control In form.Controls
            ApplyForm(form.Name, control, AddressOf ApplyFormSave)
        Next
    End Sub
#End Region

#Region "Ribbon"
    ''' <summary>
    ''' Unlike the form handler, the ribbon handler receives the key name separately, because
    ''' drop-down items are keyed by parent and tag rather than by their own name.
    ''' </summary>
    Private Delegate Sub ApplyRibbonFunc(ribbonName As String, control As Object, name As String, propertyName As String)

    ''' <summary>
    ''' Chooses the properties to translate for each Office ribbon control type. Buttons and similar
    ''' controls get Label, ScreenTip and SuperTip. Labels, tabs and groups get Label only. Button
    ''' groups and separators are skipped, and unknown types show a message box. This method does
    ''' not recurse; LoadRibbon and SaveRibbon walk the tree.
    ''' </summary>
    Private Shared Sub ApplyRibbon(ribbonName As String, control As Object, func As ApplyRibbonFunc)
        Select Case control.GetType().ToString()
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonImpl", "Microsoft.Office.Tools.Ribbon.RibbonCheckBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonComboBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonDropDownImpl", "Microsoft.Office.Tools.Ribbon.RibbonEditBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl", "Microsoft.Office.Tools.Ribbon.RibbonMenuImpl", "Microsoft.Office.Tools.Ribbon.RibbonSplitButtonImpl", "Microsoft.Office.Tools.Ribbon.RibbonToggleButtonImpl"
                For Each p In {"Label", "ScreenTip", "SuperTip"}
                    func(ribbonName, control, control.Name, p)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonLabelImpl", "Microsoft.Office.Tools.Ribbon.RibbonTabImpl", "Microsoft.Office.Tools.Ribbon.RibbonGroupImpl"
                For Each p In {"Label"}
                    func(ribbonName, control, control.Name, p)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonDropDownItemImpl"
                For Each p In {"Label", "ScreenTip", "SuperTip"}
                    ' Drop-down items are keyed by their parent's name and their Tag, for example
                    ' "Ribbon1.ddMode.Fast.Label".
                    func(ribbonName, control, control.Parent.Name & "." & control.Tag, p)
                Next

            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl", "Microsoft.Office.Tools.Ribbon.RibbonSeparatorImpl"
            Case Else
                MsgBox(ribbonName & " " & control.Name & " " & control.GetType.ToString, MsgBoxStyle.Exclamation)
        End Select
    End Sub


    ''' <summary>
    ''' Same load-and-restore scheme as ApplyFormLoad: the original value is remembered once before
    ''' the first override, and restored from the defaults when the current language has no entry.
    ''' </summary>
    Private Shared Sub ApplyRibbonLoad(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then Return

        Dim fullKey As String = ribbonName + "." + name + "." + propertyName
        Dim value As String = Nothing
        If dicLoaded.TryGetValue(fullKey, value) Then
            If Not dicDefault.ContainsKey(fullKey) Then
                Dim oldValue = CallByName(control, propertyName, CallType.Get)
                dicDefault(fullKey) = oldValue.ToString()
            End If
            CallByName(control, propertyName, CallType.Let, value)
            Return
        End If

        If dicDefault.TryGetValue(fullKey, value) Then
            CallByName(control, propertyName, CallType.Let, value)
        End If
    End Sub

    ''' <summary>
    ''' Records a ribbon property's current value only when no entry exists yet for its key.
    ''' </summary>
    Private Shared Sub ApplyRibbonSave(ribbonName As String, control As Object, name As String, propertyName As String)
        If name.Contains("Copyright") Then Return

        Dim fullKey As String = ribbonName + "." + name + "." + propertyName
        If Not dicLoaded.ContainsKey(fullKey) Then
            Dim value = CallByName(control, propertyName, CallType.Get)
            dicLoaded(fullKey) = value.ToString
        End If
    End Sub

    ''' <summary>
    ''' Walks tabs, then groups, then group items. Button groups and galleries get one extra level
    ''' of items, and galleries also get their buttons. Controls nested deeper than that are not
    ''' visited.
    ''' </summary>
    Public Shared Sub LoadRibbon(ribbon As Object)
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonLoad)

            For Each grp In tab.Groups
                ApplyRibbon(ribbon.Name, grp, AddressOf ApplyRibbonLoad)

                For Each con In grp.Items
                    ApplyRibbon(ribbon.Name, con, AddressOf ApplyRibbonLoad)

                    If con.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each b In con.Items
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonLoad)
                        Next
                    End If

                    If con.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each b In con.Buttons
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonLoad)
                        Next

                        For Each b In con.Items
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonLoad)
                        Next
                    End If

                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirrors LoadRibbon, so save and load reach the same set of ribbon controls and keys.
    ''' </summary>
    Public Shared Sub SaveRibbon(ribbon As Object)
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonSave)

            For Each grp In tab.Groups
                ApplyRibbon(ribbon.Name, grp, AddressOf ApplyRibbonSave)

                For Each con In grp.Items
                    ApplyRibbon(ribbon.Name, con, AddressOf ApplyRibbonSave)

                    If con.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each b In con.Items
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonSave)
                        Next
                    End If

                    If con.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each b In con.Buttons
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonSave)
                        Next

                        For Each b In con.Items
                            ApplyRibbon(ribbon.Name, b, AddressOf ApplyRibbonSave)
                        Next
                    End If

                Next
            Next
        Next
    End Sub

#End Region

#Region "WinForm Designer"

    ''' <summary>
    ''' Looks up a key in the loaded set first, then in the defaults, and returns Nothing when
    ''' neither has it. The result is prepared for a ribbon XML attribute: \r\n becomes "&amp;#13;"
    ''' and double quotes become single quotes.
    ''' </summary>
    Friend Shared Function GetValue(name As String) As Object
        Dim value As String = Nothing
        If dicLoaded.TryGetValue(name, value) OrElse dicDefault.TryGetValue(name, value) Then
            Return value.Replace("\r\n", "&#13;").Replace("""", "'")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Context for one TranslateRibbonXml call. TranslateNode reads these fields instead of taking
    ''' them as parameters, and they are reset to Nothing after the call.
    ''' </summary>
    Private Shared _RibbonName As String
    Private Shared _CloneIDList As IDictionary(Of String, String)

    ''' <summary>
    ''' Recursively rewrites the label, screentip and supertip attributes of every element that has
    ''' an id or idQ. The key is built from the ribbon name, the id and the attribute name.
    ''' </summary>
    Private Shared Sub TranslateNode(root As XmlNode)

        Dim att As XmlAttribute = root.Attributes("id")
        If att Is Nothing Then
            att = root.Attributes("idQ")
        End If
        If att IsNot Nothing Then
            Dim name As String = att.Value
            If name.Contains(":") Then
                ' InStr is 1-based, so Substring keeps only the text after the first colon. For
                ' "x:btnRun", InStr gives 2 and the name becomes "btnRun".
                name = name.Substring(InStr(name, ":"))
            End If
            Dim cloneName As String = Nothing
            If _CloneIDList IsNot Nothing Then
                _CloneIDList.TryGetValue(name, cloneName)
            End If
            For Each propertyName In {"label", "screentip", "supertip"}
                att = root.Attributes(propertyName)
                If att IsNot Nothing Then
                    Dim value = GetValue(String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, name, propertyName))
                    ' A cloned control with no entry of its own takes the text stored under the id
                    ' it was cloned from.
                    If value Is Nothing AndAlso cloneName IsNot Nothing AndAlso Not String.Equals(cloneName, name, StringComparison.Ordinal) Then
                        ' for clone check the clone name
                        value = GetValue(String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, cloneName, propertyName))
                    End If
                    ' When no text is found, the attribute keeps the value written in the XML.
                    If value IsNot Nothing Then
                        att.Value = CStr(value).Replace("""", "&quot;")
                    End If
                End If
            Next
        End If

        If root.HasChildNodes Then
            For z As Integer = 0 To root.ChildNodes.Count - 1
                TranslateNode(root.ChildNodes(z))
            Next
        End If
    End Sub

    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String) As String
        Return TranslateRibbonXml(ribbonName, xml, Nothing)
    End Function

    ''' <summary>
    ''' Returns the ribbon XML with its captions replaced by current texts. Empty input is rejected
    ''' before the shared context is set.
    ''' </summary>
    Public Shared Function TranslateRibbonXml(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String)) As String
        If String.IsNullOrEmpty(xml) Then
            Throw New ArgumentNullException("xml")
        End If
        _RibbonName = ribbonName
        _CloneIDList = cloneIdList
        Dim doc As New XmlDocument
        ' Leaving the resolver empty means no external DTD or entity is fetched while parsing.
        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        ' The walk starts at the node after the document's first child, which is the root element
        ' when the text begins with an XML declaration.
        TranslateNode(doc.FirstChild.NextSibling)
        _RibbonName = Nothing
        _CloneIDList = Nothing
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Loads an ribbon with the Ribbon Designer and saves the labels etc. into the loaded strings.
    ''' </summary>
    ''' <param name="ribbonName">The name which is used to access the caption value in the Language string lists.</param>
    ''' <param name="xml">XMl definition of the loaded Ribbon</param>
    ''' <param name="cloneIdList">List of ID an clone ID</param>
    Public Shared Sub SaveRibbonXmlTranslation(ribbonName As String, xml As String, cloneIdList As IDictionary(Of String, String))
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        SaveNodeTranslation(ribbonName, doc.FirstChild.NextSibling, cloneIdList)
    End Sub

    ''' <summary>
    ''' The reverse of TranslateNode: it copies caption attributes into the loaded set under the
    ''' same keys. Ids listed as clones are skipped, so only the control they were cloned from gets
    ''' an entry. Values are stored exactly as written, which overwrites any earlier entry.
    ''' </summary>
    Private Shared Sub SaveNodeTranslation(ribbonName As String, root As XmlNode, cloneIDList As IDictionary(Of String, String))
        Dim att As XmlAttribute = root.Attributes("id")
        If att Is Nothing Then
            att = root.Attributes("idQ")
        End If
        If att IsNot Nothing Then
            Dim name As String = att.Value
            If name.Contains(":") Then
                name = name.Substring(InStr(name, ":"))
            End If
            If cloneIDList Is Nothing OrElse Not cloneIDList.ContainsKey(name) Then
                For Each propertyName In {"label", "screentip", "supertip"}
                    att = root.Attributes(propertyName)
                    If att IsNot Nothing Then
                        Dim key As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", ribbonName, name, propertyName)
                        dicLoaded(key) = att.Value
                    End If
                Next
            End If
        End If

        If root.HasChildNodes Then
            For z As Integer = 0 To root.ChildNodes.Count - 1
                SaveNodeTranslation(ribbonName, root.ChildNodes(z), cloneIDList)
            Next
        End If
    End Sub

#End Region

#Region "Strings"

    ''' <summary>
    ''' Strings are stored under "String."+name. Loaded text wins over a default registered by
    ''' AddString. If neither exists, the name itself is returned, so GetString("Ok") gives "Ok"
    ''' before any file is loaded.
    ''' </summary>
    Public Shared Function GetString(name As String) As String
        Dim key As String = "String." & name
        Dim value As String = Nothing
        If Not dicLoaded.TryGetValue(key, value) AndAlso Not dicDefault.TryGetValue(key, value) Then 'not found
            value = name
        End If
        ' A registered default can be Nothing, and then the method returns Nothing.
        If value Is Nothing Then Return Nothing
        Return value.Replace("\r\n", vbCrLf)
    End Function

    ''' <summary>
    ''' Formats the looked-up text with the invariant culture. For example, "Saved {0} rows" with 5
    ''' gives "Saved 5 rows". If the format string does not match the arguments, the unformatted
    ''' text is returned.
    ''' </summary>
    Public Shared Function GetString(name As String, ByVal ParamArray args As Object()) As String
        Dim resString As String = GetString(name)
        Try
            Return String.Format(CultureInfo.InvariantCulture, resString, args)
        Catch e As ArgumentNullException
        Catch e As FormatException
        End Try
        Return resString
    End Function

    ''' <summary>
    ''' Registers a default for a string key. The first registration wins, and a loaded translation
    ''' still overrides it in GetString.
    ''' </summary>
    Public Shared Sub AddString(name As String, value As String)
        Dim key As String = "String." & name
        If Not dicDefault.ContainsKey(key) Then
            dicDefault.Add(key, value)
        End If
    End Sub
#End Region

End Class
