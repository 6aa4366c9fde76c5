' Loads a saved screen layout from an XML file into ScreenCollection and provides the lookups the
' rest of the program runs against it. DeSerialize_Screens reads a root ArrayList of
' SerializeContainer items. It hands screen containers to scLoad_Screen and widget containers to
' scLoad_HSBData, linking the two through a local SortedList of screens keyed by title, and then
' attaches group children. Get_New_ButtonID assigns an ID to any screen or widget loaded with ID
' 0. The ID and name lookups walk top-level widgets and one level of group children. GF resolves
' image paths for SetImage, which SetScreenBacking uses to paint a form's background.
Imports Microsoft.VisualBasic
Imports Microsoft.WindowsCE.Forms
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Xml
Imports System.Xml.Serialization

Partial Module Util


    ''' <summary>
    ''' Returns True only when the whole file was read. Any False leaves ScreenCollection holding
    ''' whatever screens were added before the failure, because the collection is cleared before
    ''' parsing and filled as each screen loads.
    ''' </summary>
    Public Function DeSerialize_Screens(ByVal filename As String) As Boolean
        ' The serializer must know every type that can appear in the root ArrayList or in a
        ' container's obj field; an element of an unlisted type cannot be read, and Deserialize
        ' then throws into the general Catch below.
        Dim extraTypes(19) As Type
        extraTypes(0) = GetType(ScreenData)
        extraTypes(1) = GetType(HSWidgetData)
        extraTypes(2) = GetType(SerializeSDBD)
        extraTypes(3) = GetType(MySerialObjectType)
        extraTypes(4) = GetType(QuaveRelData)
        extraTypes(5) = GetType(HSTMenuLocation)
        extraTypes(6) = GetType(widget_types)

        extraTypes(7) = GetType(WidgetProp_Button)
        extraTypes(8) = GetType(WidgetProp_Frame)
        extraTypes(9) = GetType(WidgetProp_Group)
        extraTypes(10) = GetType(WidgetProp_Image)
        extraTypes(11) = GetType(WidgetProp_Label)
        extraTypes(12) = GetType(WidgetProp_ProgressBar)
        extraTypes(13) = GetType(WidgetProp_TextBox)
        extraTypes(14) = GetType(WidgetProp_TrackBar)
        extraTypes(15) = GetType(WidgetProps)

        extraTypes(16) = GetType(SerializeContainer)
        extraTypes(17) = GetType(ArrayList)

        extraTypes(18) = GetType(WidgetProp_DropList)
        extraTypes(19) = GetType(WidgetProp_ListBox)

        Dim localFile As String
        Dim screenReader As StreamReader

        Dim serializer As New XmlSerializer(GetType(ArrayList), extraTypes)

        'read app object
        Dim o_mine As ICollection
        Dim ecnt As IEnumerator

        Dim ExceptionStr As String
        Dim ExceptionDataStr As String


        localFile = filename
        If localFile Is Nothing Then localFile = ""
        ' Nothing or a blank name falls back to default.xml beside the executable. A missing file
        ' returns False before ScreenCollection is touched.
        If localFile.Trim = "" Then localFile = gEXEPath & "\default.xml"
        If System.IO.File.Exists(localFile) = False Then Return False

        screenReader = New StreamReader(localFile)
        Dim ScreensLoaded As New SortedList

        ExceptionStr = ""
        ExceptionDataStr = ""
        SyncLock screenLockObj
            ' Cleared up front so the loaders below can add straight into it; screens from a
            ' previous load are gone even if this load fails.
            ScreenCollection.Clear()
        End SyncLock
        Try
            o_mine = serializer.Deserialize(screenReader)
            Dim oaMine As ArrayList
            Dim sc As SerializeContainer
            Dim ob As Object
            Dim bd As HSWidgetData
            Dim sf As ScreenForm

            ' Three passes over the same top-level items follow in a fixed order: screens and
            ' application data, then top-level widgets, then group children. Widgets find their
            ' screen by ScreenName in ScreensLoaded, so every screen must be in that list before
            ' the second pass runs.
            ecnt = o_mine.GetEnumerator
            ecnt.Reset()
            If o_mine.Count > 0 Then
                While ecnt.MoveNext
                    sc = Nothing
                    oaMine = Nothing
                    ob = ecnt.Current
                    ' Nested Array or ArrayList items are left for the third pass; anything else
                    ' is reported and skipped.
                    If TypeOf ob Is SerializeContainer Then
                        sc = ob
                    ElseIf TypeOf ob Is Array Then
                    ElseIf TypeOf ob Is ArrayList Then
                    Else
                        gStartup.BackFormMessage("Deserialize Error: Unknown object type (1)=" & ob.GetType.ToString)
                    End If

                    If sc IsNot Nothing Then
                        If sc.objtype = MySerialObjectType.AppData Then
                            Try
                                ' AppData is replaced by the container's object; an exception here
                                ' ends the whole load with False.
                                AppData = sc.obj
                            Catch ex As Exception
                                ExceptionStr = ex.Message
                                If ex.InnerException IsNot Nothing Then
                                    ExceptionDataStr = ex.InnerException.Message
                                End If
                                gStartup.BackFormMessage("Desrialize Error: Deserialize Application Data exception(1) " & ExceptionStr & " := " & ExceptionDataStr)
                                Return False
                            End Try
                        ElseIf sc.objtype = MySerialObjectType.ScreenData Then
                            ' A screen that fails to load stops the load; scLoad_Screen has
                            ' already shown its own message box.
                            If scLoad_Screen(sc, ScreensLoaded) = False Then Return False
                        ElseIf sc.objtype <> MySerialObjectType.HSWidgetData Then
                        End If
                    End If
                End While
            End If

            ecnt.Reset()
            If o_mine.Count > 0 Then
                While ecnt.MoveNext
                    sc = Nothing
                    oaMine = Nothing
                    ob = ecnt.Current
                    If TypeOf ob Is SerializeContainer Then
                        sc = ob
                    ElseIf TypeOf ob Is Array Then
                    ElseIf TypeOf ob Is ArrayList Then
                    Else
                        gStartup.BackFormMessage("Desrialize Error: Unknown object type (3)=" & ob.GetType.ToString)
                    End If

                    If sc IsNot Nothing Then
                        ' Only containers that are neither application data nor screens are
                        ' handled here. HSWidgetData goes to its screen, and any other object type
                        ' is reported but does not stop the load.
                        If sc.objtype <> MySerialObjectType.AppData AndAlso sc.objtype <> MySerialObjectType.ScreenData Then
                            If sc.objtype = MySerialObjectType.HSWidgetData Then
                                ' A widget whose ScreenName matches no loaded title is dropped
                                ' without an error; only an exception inside scLoad_HSBData
                                ' returns False.
                                If scLoad_HSBData(sc, ScreensLoaded) = False Then Return False
                            Else
                                gStartup.BackFormMessage("Desrialize Error: Unknown object type (4)=" & sc.obj.GetType.ToString)
                            End If
                        End If
                    End If
                End While
            End If

            'Add children to groups
            ecnt.Reset()
            If o_mine.Count > 0 Then
                While ecnt.MoveNext
                    sc = Nothing
                    oaMine = Nothing
                    ob = ecnt.Current
                    ' Top-level containers were handled by the first two passes, so this pass
                    ' reads only nested lists. An old-style Array is copied into an ArrayList so
                    ' both shapes share the loop below.
                    If TypeOf ob Is SerializeContainer Then
                        'do nothing
                    ElseIf TypeOf ob Is Array Then
                        'This is obsolete
                        Try
                            Dim oMine() As Object
                            oMine = ob
                            'Do we need to convert this into a
                            'dynamic array?
                            oaMine = New ArrayList
                            For iCnt As Integer = 0 To UBound(oMine)
                                oaMine.Add(oMine(iCnt))
                            Next
                        Catch ex As Exception
                        End Try

                    ElseIf TypeOf ob Is ArrayList Then
                        oaMine = ob
                    Else
                        gStartup.BackFormMessage("Desrialize Error: Unknown object type (5)=" & ob.GetType.ToString)
                    End If
                    Dim lastCheck As String
                    lastCheck = ""
                    If oaMine IsNot Nothing Then
                        Dim button As HSButton
                        Dim CopyButton As HSButton
                        Dim slookforgroup As String

                        ' A nested widget is attached only when four conditions hold: its screen
                        ' is loaded, that screen already holds at least one top-level control, the
                        ' widget names a group, and a group of that name exists on the screen.
                        For Each sc In oaMine
                            lastCheck = "sc is nothing"
                            If sc Is Nothing Then
                                'do nothing
                            Else
                                bd = sc.obj
                                lastCheck = "bd is nothing"
                                If bd Is Nothing Then
                                    ' do nothing
                                Else
                                    Try
                                        lastCheck = "col does not contain the screen"
                                        If ScreensLoaded.ContainsKey(bd.ScreenName) = False Then
                                            ' do nothing
                                        Else
                                            sf = ScreensLoaded.Item(bd.ScreenName)
                                            lastCheck = "hscontrols is nothing"
                                            If sf.HSControls Is Nothing Then
                                                ' do nothing
                                            Else
                                                lastCheck = "count is zero"
                                                If sf.HSControls.Count = 0 Then
                                                    ' do nothing
                                                Else
                                                    ' 1. does the group to look for
                                                    '    exists and if so
                                                    ' 2. are we dealing with a child or a existing widget?
                                                    slookforgroup = Get_MemberOfGroupName(bd).Trim
                                                    lastCheck = "slookforgroup is empty"
                                                    ' Nested widgets with a blank group name are not
                                                    ' placed anywhere by this pass.
                                                    If slookforgroup = "" Then
                                                        ' do nothing
                                                    Else
                                                        lastCheck = ""
                                                        ' first search for the parent group
                                                        For Each button In sf.HSControls
                                                            ' Every group on the screen whose trimmed name
                                                            ' matches gets its own copy, so two groups with the
                                                            ' same name each receive the child.
                                                            If button.Data.WidgetType = widget_types.WidgetGroup Then
                                                                If button.Data.MyName.Trim = slookforgroup Then
                                                                    ' Hey we found it create a copy of the child
                                                                    CopyButton = New HSButton(bd.WidgetType)
                                                                    ' The child is copied with CopyData rather than
                                                                    ' shared and keeps its saved ID. An ID of 0 is
                                                                    ' replaced by a fresh one from Get_New_ButtonID,
                                                                    ' which scans ScreenCollection as filled so far.
                                                                    CopyData(bd, CopyButton.Data)
                                                                    CopyButton.Data.ID = bd.ID
                                                                    If CopyButton.Data IsNot Nothing Then
                                                                        If CopyButton.Data.ID = 0 Then
                                                                            CopyButton.Data.ID = Get_New_ButtonID()
                                                                        End If
                                                                    End If
                                                                    ' The member-of-group name is rewritten to the
                                                                    ' group's untrimmed MyName, so later comparisons see
                                                                    ' the group's own spelling.
                                                                    Set_MemberOfGroupName(CopyButton.Data, button.Data.MyName)
                                                                    button.Data.wp_Group.WidgetCollection.Add(CopyButton)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ExceptionStr = ex.Message
                                        If ex.InnerException IsNot Nothing Then
                                            ExceptionDataStr = ex.InnerException.Message
                                        End If
                                        gStartup.BackFormMessage("Desrialize Error: Deserialize HSButtonData for Group exception(4) " & ExceptionStr & " := " & ExceptionDataStr)
                                        ' Any exception while attaching a child ends the load with
                                        ' False after the message.
                                        Return False
                                    End Try
                                End If ' If bd Is Nothing Then
                            End If 'If sc Is Nothing Then
                        Next
                    End If
                End While
            End If
            screenReader.Close()

        Catch ex As Exception

            ExceptionStr = ex.Message
            If ex.InnerException IsNot Nothing Then
                ExceptionDataStr = ex.InnerException.Message
            End If

            MsgBox("Deserialize general exception(end) " & localFile & "" & ExceptionStr & " := " & ExceptionDataStr)
            gStartup.BackFormMessage("Desrialize Error: Deserialize general exception(end) " & ExceptionStr & " := " & ExceptionDataStr)
            Return False
        Finally
            ' A failed load must not keep the file open: the .last fallback copies over it.
            screenReader.Close()
        End Try

        Try
            screenReader = Nothing
        Catch ex As Exception
        End Try

        Try
            ' On success the file is copied to the same name plus .last, overwriting any older
            ' copy. The copy uses the filename argument, not the default path chosen above, and a
            ' copy failure is ignored without changing the True result.
            File.Copy(filename, filename & ".last", True)
        Catch ex As Exception
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Places one widget container on its screen, which it looks up by the widget's ScreenName in
    ''' the title-keyed list built by scLoad_Screen. The HSWidgetData object itself becomes the
    ''' button's Data, not a copy. Returns False only on an exception, such as sc.obj not being
    ''' HSWidgetData or the screen's HSControls being Nothing. An unknown screen name returns True
    ''' with nothing added.
    ''' </summary>
    Public Function scLoad_HSBData(ByRef sc As SerializeContainer, ByRef col As SortedList) As Boolean
        Dim bd As HSWidgetData
        Dim b As HSButton
        Dim ExceptionStr As String
        Dim ExceptionDataStr As String
        Dim sf As ScreenForm

        ExceptionDataStr = ""
        ExceptionStr = ""

        Try
            bd = sc.obj
            If col.ContainsKey(bd.ScreenName) Then
                sf = col.Item(bd.ScreenName)
                b = New HSButton(bd.WidgetType)
                b.Data = bd

                If b.Data IsNot Nothing Then
                    ' An ID of 0 marks a widget saved without one. MyName is forced to an empty
                    ' string because the name lookups call ToLower and Trim on it.
                    If b.Data.ID = 0 Then
                        b.Data.ID = Get_New_ButtonID()
                    End If
                    If b.Data.MyName Is Nothing Then
                        b.Data.MyName = ""
                    End If
                End If
                sf.HSControls.Add(b)

            End If

        Catch ex As Exception
            ExceptionStr = ex.Message
            If ex.InnerException IsNot Nothing Then
                ExceptionDataStr = ex.InnerException.Message
            End If
            MsgBox("Deserialize HSButtonData exception(3) " & ExceptionStr & " := " & ExceptionDataStr)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Wraps a screen container's ScreenData in a new ScreenForm and registers it both in the
    ''' title-keyed list and in ScreenCollection. Returns False with a message box on any exception,
    ''' including sc.obj being Nothing or not ScreenData.
    ''' </summary>
    Public Function scLoad_Screen(ByRef sc As SerializeContainer, ByRef col As SortedList) As Boolean


        Dim newSf As New ScreenForm
        Dim se As String
        Dim ExceptionDataStr As String

        ExceptionDataStr = ""
        se = ""
        Try
            newSf.ScreenData = sc.obj
            If newSf.ScreenData.ID = 0 Then
                newSf.ScreenData.ID = Get_New_ButtonID()
            End If
            ' Titles are keys in col, so a repeated title is renamed by appending a space and the
            ' first unused number. Example: with Main and Main 1 already loaded, i=1 gives Main 1,
            ' which is taken, so i becomes 2, the title resets to Main and Main 2 is used. Widgets
            ' saved with ScreenName Main still attach to the first screen.
            If col.ContainsKey(newSf.ScreenData.ScreenTitle) Then
                Dim i As Integer
                Dim finding As Boolean
                Dim sNewTitle As String

                i = 1
                sNewTitle = newSf.ScreenData.ScreenTitle
                finding = True
                While finding
                    sNewTitle = sNewTitle & " " & i.ToString
                    If col.ContainsKey(sNewTitle) Then
                        i += 1
                        sNewTitle = newSf.ScreenData.ScreenTitle
                    Else
                        newSf.ScreenData.ScreenTitle = sNewTitle
                        finding = False
                    End If

                End While
            End If

            ' col.Add throws on a duplicate key, which the renaming above prevents.
            col.Add(newSf.ScreenData.ScreenTitle, newSf)
            SyncLock screenLockObj
                ScreenCollection.Add(newSf)
            End SyncLock

            Return True

        Catch ex As Exception
            se = "[" & Erl.ToString & "] " & ex.Message
            If ex.InnerException IsNot Nothing Then
                ExceptionDataStr = ex.InnerException.Message
            End If
            MsgBox("Deserialize ScreenData exception(2) " & se & " := " & ExceptionDataStr)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Applies a screen's saved background to its real form. In image mode the image is loaded
    ''' through SetImage straight into the form's BackgroundImage; otherwise the stored ARGB integer
    ''' sets BackColor. A Nothing screen or ScreenData leaves the form unchanged.
    ''' </summary>
    Public Sub SetScreenBacking(ByRef sc As ScreenForm, ByRef scr As ScreenFormReal)
        If sc Is Nothing Then Exit Sub
        If sc.ScreenData Is Nothing Then Exit Sub

        If sc.ScreenData.Screen_BackgroundMode = background_modes.BACK_IMAGE Then
            SetImage(sc.ScreenData.Screen_BackgroundImage, scr.BackgroundImage)
            Try
                scr.BackgroundImageLayout = sc.ScreenData.Screen_BackgroundImageLayout
            Catch ex As Exception
            End Try
        Else
            ' A stored colour of 0, or one whose ARGB value equals &HFFFFFF, leaves the form's
            ' existing BackColor in place.
            If sc.ScreenData.Screen_BackgroundColor = 0 Then Exit Sub
            Dim cc As Color = System.Drawing.Color.FromArgb(sc.ScreenData.Screen_BackgroundColor)
            If cc.ToArgb = &HFFFFFF Then Exit Sub
            Try
                scr.BackColor = System.Drawing.Color.FromArgb(sc.ScreenData.Screen_BackgroundColor)
            Catch ex As Exception
            'allow this to fail
            End Try
        End If 'if Screen_backgroundmode = 2 Then

    End Sub

    ''' <summary>
    ''' Must run before DeSerialize_Screens is given a blank name and before GF, since both build
    ''' paths from gEXEPath and RootPath. gEXEPath is the folder of the first module of the running
    ''' assembly. RootPath comes from the RootGraphicsPath setting and is never left Nothing.
    ''' </summary>
    Public Sub InitVars()
        gEXEPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        RootPath = Settings("RootGraphicsPath", "False")
        If RootPath Is Nothing Then RootPath = ""
    End Sub

    ''' <summary>
    ''' Uses the VB Timer value, seconds since midnight as a Double, as the new ID. It checks that
    ''' value against every screen ID, every top-level widget ID and every group child ID in
    ''' ScreenCollection. On a clash, GoTo leaves the SyncLock, releasing the lock, and reads Timer
    ''' again, so the call loops until the clock has moved to an unused value.
    ''' </summary>
    Public Function Get_New_ButtonID() As Double
        Dim ButtonID As Double
        Dim sf As ScreenForm
        Dim bd As HSButton
        Dim bdsub As HSButton


Next_ButtonID:
        ButtonID = Timer

        SyncLock screenLockObj
            For Each sf In ScreenCollection
                ' Example: if Timer returns 36000.5 and a screen already has that ID, the search
                ' restarts from the first screen with whatever later value Timer gives.
                If sf.ScreenData.ID = ButtonID Then GoTo Next_ButtonID
                If sf.HSControls IsNot Nothing AndAlso sf.HSControls.Count > 0 Then
                    For Each bd In sf.HSControls
                        If bd IsNot Nothing AndAlso bd.Data IsNot Nothing Then
                            If bd.Data.ID = ButtonID Then GoTo Next_ButtonID
                            If bd.Data.WidgetType = widget_types.WidgetGroup Then
                                If bd.Data.wp_Group.WidgetCollection IsNot Nothing Then
                                    If bd.Data.wp_Group.WidgetCollection.Count > 0 Then
                                        For Each bdsub In bd.Data.wp_Group.WidgetCollection
                                            If bdsub.Data IsNot Nothing Then
                                                If bdsub.Data.ID = ButtonID Then GoTo Next_ButtonID
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            Return ButtonID
        End SyncLock
        ' Again this is a low probability error
        ' dont sweat it just let it time out and generate a unique button ID
    End Function


    ''' <summary>
    ''' Finds the first widget, in ScreenCollection order, whose ScreenName and MyName both equal
    ''' the arguments ignoring case. Each group's children are checked right after the group itself.
    ''' Returns Nothing when nothing matches or when any exception occurs during the walk; the lock
    ''' is released on every return.
    ''' </summary>
    Public Function Get_HSButton_By_Name(ByVal screen_name As String, ByVal name As String) As HSButton
        Dim bd As HSButton
        Dim bdChild As HSButton
        Dim bdgroup As WidgetProp_Group
        Dim sf As ScreenForm
        If ScreenCollection Is Nothing Then Return Nothing
        If ScreenCollection.Count = 0 Then Return Nothing
        Try
            SyncLock screenLockObj
                For Each sf In ScreenCollection
                    If sf.HSControls IsNot Nothing AndAlso sf.HSControls.Count > 0 Then
                        For Each bd In sf.HSControls
                            If bd.Data IsNot Nothing Then
                                If bd.Data.ScreenName.ToLower = screen_name.ToLower And bd.Data.MyName.ToLower = name.ToLower Then Return bd
                                If bd.Data.WidgetType = widget_types.WidgetGroup Then
                                    bdgroup = bd.Data.wp_Group
                                    If bdgroup.WidgetCollection IsNot Nothing Then
                                        If bdgroup.WidgetCollection.Count > 0 Then
                                            For Each bdChild In bdgroup.WidgetCollection
                                                If bdChild.Data IsNot Nothing Then
                                                    If bdChild.Data.ScreenName.ToLower = screen_name.ToLower And bdChild.Data.MyName.ToLower = name.ToLower Then Return bdChild
                                                End If
                                            Next
                                        End If
                                    End If
                                    bdgroup = Nothing
                                End If
                            End If
                        Next
                    End If
                Next
            End SyncLock
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds a widget by ID at the top level or one level inside groups. When target_hscontrols is
    ''' given, only that list is searched, and without screenLockObj; otherwise all screens are
    ''' searched under the lock. An ID of 0, which the loaders treat as unassigned, or an empty
    ''' ScreenCollection returns Nothing even when a target list is passed, and so does any
    ''' exception during the search.
    ''' </summary>
    Public Function Get_HSButton_By_ID(ByVal ID As Double, Optional ByVal target_hscontrols As ArrayList = Nothing) As HSButton
        Dim bd As HSButton
        Dim bdSChild As HSButton
        Dim bdgroup As WidgetProp_Group
        If ID = 0 Then Return Nothing
        Dim sf As ScreenForm
        If ScreenCollection Is Nothing Then Return Nothing
        If ScreenCollection.Count = 0 Then Return Nothing
        If target_hscontrols IsNot Nothing Then
            Try
                If target_hscontrols.Count > 0 Then
                    For Each bd In target_hscontrols
                        If bd.Data IsNot Nothing Then
                            If bd.Data.ID = ID Then Return bd
                            If bd.Data.WidgetType = widget_types.WidgetGroup Then
                                bdgroup = bd.Data.wp_Group
                                If bdgroup.WidgetCollection IsNot Nothing Then
                                    If bdgroup.WidgetCollection.Count > 0 Then
                                        For Each bdSChild In bdgroup.WidgetCollection
                                            If bdSChild.Data IsNot Nothing Then
                                                If bdSChild.Data.ID = ID Then Return bdSChild
                                            End If
                                        Next
                                    End If
                                End If
                                bdgroup = Nothing
                            End If
                        End If
                    Next
                End If
            Catch
            End Try
        Else
            Try
                SyncLock screenLockObj
                    For Each sf In ScreenCollection
                        If sf.HSControls IsNot Nothing AndAlso sf.HSControls.Count > 0 Then
                            For Each bd In sf.HSControls
                                If bd.Data IsNot Nothing Then
                                    If bd.Data.ID = ID Then Return bd
                                    If bd.Data.WidgetType = widget_types.WidgetGroup Then
                                        bdgroup = bd.Data.wp_Group
                                        If bdgroup.WidgetCollection IsNot Nothing Then
                                            If bdgroup.WidgetCollection.Count > 0 Then
                                                For Each bdSChild In bdgroup.WidgetCollection
                                                    If bdSChild.Data IsNot Nothing Then
                                                        If bdSChild.Data.ID = ID Then Return bdSChild
                                                    End If
                                                Next
                                            End If
                                        End If
                                        bdgroup = Nothing
                                    End If
                                End If
                            Next
                        End If
                    Next
                End SyncLock
            Catch
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves a file reference to a usable path. Web addresses, UNC paths, relative paths
    ''' starting with .. or .\ and drive-letter paths are returned trimmed. Other names are tried
    ''' under RootPath, under gEXEPath, as given, under RootPath\cache and under RootPath\cache\,
    ''' and the first existing file wins. Example: \img\a.png with RootPath \SD\gfx becomes
    ''' \SD\gfx\img\a.png if that file exists. If none exists, the untrimmed input is returned.
    ''' </summary>
    Public Function GF(ByVal InFile As String) As String
        If InFile Is Nothing Then Return ""
        If InFile.Trim = "" Then Return ""
        If InFile.ToLower.StartsWith("http") Then Return InFile.Trim
        If InFile.StartsWith("\\") Then Return InFile.Trim
        If InFile.StartsWith("..") Then Return InFile.Trim
        ' c:
        If Len(InFile) > 1 AndAlso Mid$(InFile.Trim, 2, 1) = ":" Then Return InFile.Trim
        If Len(InFile) > 1 AndAlso InFile.StartsWith(".\") Then Return InFile.Trim

        If File.Exists(RootPath & InFile.Trim) Then Return RootPath & InFile.Trim
        If File.Exists(gEXEPath & InFile.Trim) Then Return gEXEPath & InFile.Trim
        If File.Exists(InFile.Trim) Then Return InFile.Trim
        If File.Exists(RootPath & "\cache" & InFile.Trim) Then Return RootPath & "\cache" & InFile.Trim
        If File.Exists(RootPath & "\cache\" & InFile.Trim) Then Return RootPath & "\cache\" & InFile.Trim

        Return InFile
    End Function
    Function MyImageFromFile(ByVal sFile As String) As System.Drawing.Image
        Dim nobj As System.Drawing.Image
        Try
            'System.Drawing.Image.FromFile locks the file
            ' FromStream doesn't lock the file !!!!!!!!!!!!!!!!
            ' The stream is closed once the bitmap is built, or its build failed; any failure
            ' returns Nothing.
            Using imageStream As New FileStream(sFile, FileMode.Open, FileAccess.Read)
                nobj = New Bitmap(imageStream)
            End Using
            Return nobj
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads an image into ObjImage, which is ByRef so a caller can pass a property such as a
    ''' form's BackgroundImage. A Nothing name is turned into an empty string in the caller's
    ''' variable too, and a blank name clears ObjImage.
    ''' </summary>
    Public Sub SetImage(ByRef ImageFile As String, ByRef ObjImage As System.Drawing.Image)
        Dim myImage As Image
        Dim sPath As String
        If ImageFile Is Nothing Then ImageFile = ""
        myImage = Nothing
        sPath = GF(ImageFile)
        If ImageFile.Trim = "" Then
            ObjImage = Nothing
            Exit Sub
        End If
        If System.IO.File.Exists(sPath) Then
            Try
                ' The cache is keyed by the name as given, not by the resolved path, so repeated
                ' requests for the same name get the same shared Image instance.
                If imagecache.Contains(ImageFile) Then myImage = imagecache.Item(ImageFile)
                If myImage Is Nothing Then
                    myImage = MyImageFromFile(sPath)
                    imagecache.Add(myImage, ImageFile)
                    ObjImage = myImage
                Else
                    ObjImage = myImage
                End If
            Catch ex As Exception
                If myImage IsNot Nothing Then
                    ObjImage = myImage
                Else
                    ObjImage = Nothing
                End If
            End Try
        ElseIf sPath.ToLower.StartsWith("http") Then
            Dim ni As System.Drawing.Image = Nothing
            Try
                ni = Get_ItemStatus_Image_for_UI(sPath, "", 0, 0, False, True)
            Catch ex As Exception
            End Try
            If ni IsNot Nothing Then
                ObjImage = ni
            End If
        Else
            ObjImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Tells whether a widget behaves as one unit with its group. A group answers with its own
    ''' ActAsOne flag. A member uses the first group whose trimmed name equals its member-of-group
    ''' name, searching all screens and not only its own. Nothing, a blank group name or no matching
    ''' group gives False.
    ''' </summary>
    Friend Function ActsAsOne(ByRef Data As HSWidgetData) As Boolean
        Dim bd As HSButton
        Dim bdg As WidgetProp_Group
        Dim sf As ScreenForm
        Dim s As String
        If Data Is Nothing Then Return False
        If Data.WidgetType = widget_types.WidgetGroup Then
            bdg = Data.wp_Group
            Return bdg.ActAsOne
        Else
            s = Get_MemberOfGroupName(Data)
            If s.Trim <> "" Then
                SyncLock screenLockObj
                    For Each sf In ScreenCollection
                        If sf IsNot Nothing Then
                            For Each bd In sf.HSControls
                                If bd IsNot Nothing Then
                                    If bd.Data.WidgetType = widget_types.WidgetGroup Then
                                        If bd.Data.MyName.Trim = s.Trim Then
                                            bdg = bd.Data.wp_Group()
                                            Return bdg.ActAsOne
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End SyncLock
            Else
                Return False
            End If
        End If
        Return False
    End Function

End Module
