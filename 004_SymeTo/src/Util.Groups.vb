Partial Module Util

    ''' <summary>
    ''' Shows Text in the message strip of the visible screens (of every screen when AllScreens) for
    ''' the given time.
    ''' </summary>
    Public Sub DisplayOverlayText(ByVal Text As String, ByVal Duration As TimeSpan, ByVal AllScreens As Boolean)
        For Each f As ScreenFormReal In ScreenCollectionReal
            If f IsNot Nothing AndAlso (AllScreens Or f.Visible) Then f.DrawMessage(Text, Duration)
        Next
    End Sub

    ''' <summary>
    ''' With MainScreenReturn set, shows the main screen alone once nothing was pressed for
    ''' MainScreenTimeout minutes.
    ''' </summary>
    Public Sub CheckReturnToMainScreen()
        If AppData Is Nothing OrElse Not AppData.MainScreenReturn Then Exit Sub
        If Now.Subtract(LastPress).TotalMinutes < AppData.MainScreenTimeout Then Exit Sub
        Dim main As ScreenFormReal = Nothing
        SyncLock screenLockObj
            For Each sf As ScreenForm In ScreenCollection
                If sf.ScreenData IsNot Nothing AndAlso sf.ScreenData.IsMain Then
                    main = Get_ScreenFormReal(sf)
                    Exit For
                End If
            Next
        End SyncLock
        If main Is Nothing Then Exit Sub
        If Not main.Visible Then
            main.Show()
            main.BringToFront()
            ForceScreenDataUpdate = True
        End If
        For Each f As ScreenFormReal In ScreenCollectionReal
            If f IsNot Nothing AndAlso f IsNot main AndAlso f.Visible Then f.Hide()
        Next
    End Sub

    ''' <summary>
    ''' The name of the group the widget is in; "" when none.
    ''' </summary>
    Friend Function Get_MemberOfGroupName(ByVal Data As HSWidgetData) As String
        If Data Is Nothing OrElse Data.wp Is Nothing Then Return ""
        Dim s As String = Data.wp.MemberOfGroupName
        If s Is Nothing Then Return ""
        Return s
    End Function

    Friend Sub Set_MemberOfGroupName(ByVal Data As HSWidgetData, ByVal GroupName As String)
        If Data IsNot Nothing AndAlso Data.wp IsNot Nothing Then Data.wp.MemberOfGroupName = GroupName
    End Sub

    ''' <summary>
    ''' Copies every field of Source into Dest; both then share the same widget properties (wp),
    ''' status images, colours and action lists.
    ''' </summary>
    Friend Sub CopyData(ByVal Source As HSWidgetData, ByVal Dest As HSWidgetData)
        For Each f As Reflection.FieldInfo In GetType(HSWidgetData).GetFields()
            f.SetValue(Dest, f.GetValue(Source))
        Next
    End Sub

End Module
