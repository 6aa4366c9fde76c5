Imports OpenNETCF
Imports System.Runtime.InteropServices
Imports OpenNETCF.Media
Imports System.IO
Imports System.Threading

Partial Public Class HSButton

    ''' <summary>
    ''' Runs one of the widget's three action lists in list order. Activate without ForChange runs
    ''' Actions_Active. Activate with ForChange runs Actions_Change, but only for drop lists, text
    ''' boxes, track bars and list boxes. Deactivation runs Actions_DeActive, except on drop lists
    ''' and list boxes. It returns at once during shutdown, while ActionBusy is set, or when Data or
    ''' any of the three lists is Nothing, even one that will not be used. ActionBusy is held for
    ''' the whole run. The activate, deactivate, toggle and modal-screen actions clear it before
    ''' their nested call. Every early end jumps to label 880, which clears it.
    ''' </summary>
    Public Sub HandleAction(ByVal Activate As Boolean, ByVal ForChange As Boolean)
1:          If ShuttingDown Then Exit Sub
2:          If ActionBusy = True Then Exit Sub
3:          If Data Is Nothing Then Exit Sub
4:          If Data.Actions_Active Is Nothing Then Exit Sub
5:          If Data.Actions_Change Is Nothing Then Exit Sub
6:          If Data.Actions_DeActive Is Nothing Then Exit Sub
7:          If Data.WidgetType = widget_types.HS_DropList And ForChange = False Then Exit Sub
8:          Try
9:              ActionBusy = True
10:
11:
12:             Dim tl As List(Of TouchAction)
13:             If Activate = True Then
                'active
14:                 If Data.Actions_Active.Count = 0 And ForChange = False Then GoTo 880
15:                 If ForChange = True Then
16:                     If Data.WidgetType = widget_types.HS_DropList Or Data.WidgetType = widget_types.HS_TextBox Or Data.WidgetType = widget_types.HS_TrackBar Or Data.WidgetType = widget_types.HS_ListBox Then
17:                         If Data.Actions_Change.Count = 0 Then GoTo 880
18:                     Else
19:                         GoTo 880
20:                     End If
21:                 End If
22:                 If ForChange Then
23:                     tl = Data.Actions_Change
24:                 Else
25:                     tl = Data.Actions_Active
26:                 End If
27:             Else
28:                 If Data.Actions_DeActive.Count = 0 Then GoTo 880
29:                 If Data.WidgetType = widget_types.HS_DropList Or Data.WidgetType = widget_types.HS_ListBox Then
30:                     GoTo 880
31:                 End If
32:                 tl = Data.Actions_DeActive
33:             End If
34:             If tl Is Nothing Then GoTo 880
35:             For Each ta As TouchAction In tl
36:                 If ta.Action > 0 Then
37:                     Dim ac As Actions = ta.Action
38:                     Select Case ac
                        ' A launch failure is reported in a message box, and the remaining
                        ' actions still run.
                        Case Actions.Launch_Application 'no loop issues
39:                             Try
                                ' ActString is the program to start, with an empty argument
                                ' string.
                                Process.Start(ta.ActString, "")
46:                             Catch ex As Exception
47:                                 MsgBox("Error launching app: " & ex.Message)
48:                             End Try
49:                         Case Actions.MinimizeApp 'no loop issues
50:
51:                             SyncLock screenLockObj
52:                                 For Each scf As ScreenForm In ScreenCollection
53:                                     If scf.ActiveForm IsNot Nothing Then
54:                                         If scf.ActiveForm.Visible Then
55:                                             ShowWindow(scf.ActiveForm.Handle, 6)
57:                                         End If
58:                                     End If
59:                                 Next
60:                             End SyncLock
61:                         Case Actions.Application_Exit 'no loop issues
62:                             MHandler_Exit_Real()
63:                         Case Actions.Screen_Close, Actions.Screen_Show_Also, Actions.Screen_Show_Also_Modal, Actions.Screen_Show_Only
64:
65:                             OKToHide = False
66:                             Dim scnt As Integer = 0
67:                             SyncLock screenLockObj
68:                                 For Each scf As ScreenForm In ScreenCollection
69:                                     scnt = scnt + 1
70:                                     If ta.ActString.Trim.ToLower = scf.ScreenData.ScreenTitle.Trim.ToLower Then
71:                                         If ac = Actions.Screen_Close Then
72:                                             If scf.ActiveForm IsNot Nothing Then
73:                                                 If scf.ActiveForm.Visible Then
74:                                                     Dim scfr As ScreenFormReal = Get_ScreenFormReal(scf)
75:                                                     If scfr IsNot Nothing Then
76:                                                         scfr.Hide()
77:                                                         scfr.DialogResult = System.Windows.Forms.DialogResult.OK
81:                                                     End If
82:                                                 End If
83:                                             End If
84:                                             Exit For
85:                                         ElseIf ac = Actions.Screen_Show_Also Then
86:                                             Dim scfr As ScreenFormReal = Get_ScreenFormReal(scf)
87:                                             If scfr IsNot Nothing Then
88:                                                 If HandleScreenPasscode(scfr) Then
89:                                                     scfr.Show()
92:                                                     scfr.BringToFront()
93:                                                     ForceScreenDataUpdate = True
94:                                                 Else
95:                                                     Continue For
96:                                                 End If
97:                                             End If
98:                                             Exit For
99:                                         ElseIf ac = Actions.Screen_Show_Also_Modal Then
100:                                            Dim scfr As ScreenFormReal = Get_ScreenFormReal(scf)
101:                                            If scfr IsNot Nothing Then
102:                                                ActionBusy = False
103:                                                If HandleScreenPasscode(scfr) Then
104:                                                    scfr.ShowDialog()
107:                                                Else
108:                                                    Continue For
109:                                                End If
110:                                            End If
111:                                            Exit For
112:                                        ElseIf ac = Actions.Screen_Show_Only Then
113:                                            ShowScreenOnly(scf, False)
114:                                            Exit For
115:                                        End If
116:                                    End If
117:                                Next
118:                            End SyncLock
119:
120:                            Dim toShow As ScreenForm = Nothing
121:                            OKToHide = False
122:                            SyncLock screenLockObj
123:                                For Each scf As ScreenForm In ScreenCollection
124:                                    If scf IsNot Nothing Then
125:                                        If scf.ScreenData IsNot Nothing Then
126:                                            If scf.ScreenData.IsMain Then
127:                                                toShow = scf
128:                                            End If
129:                                            If scf.ActiveForm IsNot Nothing Then
130:                                                If scf.ActiveForm.Visible Then
131:                                                    OKToHide = True
132:                                                End If
133:                                            End If
134:                                        End If
135:                                    End If
136:                                Next
137:                            End SyncLock
138:                            If OKToHide = False Then
139:                                If toShow Is Nothing Then
140:                                    Try
141:                                        If gOpen Is Nothing Then
142:                                            gOpen = New OpenXML
143:                                            gOpen.ShowOpen()
144:                                        Else
145:                                            gOpen.ShowOpen()
146:                                        End If
147:                                    Catch ex As Exception
148:                                    End Try
149:                                Else
150:                                    If toShow.ActiveForm Is Nothing Then
151:                                        Try
152:                                            If gOpen Is Nothing Then
153:                                                gOpen = New OpenXML
154:                                                gOpen.ShowOpen()
155:                                            Else
156:                                                gOpen.ShowOpen()
157:                                            End If
158:                                        Catch ex As Exception
159:                                        End Try
160:                                    Else
161:                                        toShow.ActiveForm.Show()
162:                                    End If
163:                                End If
164:                            End If
165:                        Case Actions.Control_Set_Image_Norm
166:                            If ta.ActControlID > 0 Then
                                ' A failed lookup is treated the same as a missing widget.
                                ' Exit Select then moves on to the next action instead of
                                ' ending the list.
                                Dim hs As HSButton
167:                                Try
168:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
169:                                Catch ex As Exception
170:                                    hs = Nothing
171:                                End Try
172:                                If hs Is Nothing Then Exit Select
173:                                Select Case hs.Data.WidgetType
                                    ' An image file and an image URL are mutually exclusive on
                                    ' labels and images: setting one clears the other. List
                                    ' boxes and groups only take the file. Other widget types
                                    ' are ignored. UnSelectedImage is cleared and Selected
                                    ' forced False on every handled type.
                                    Case widget_types.HS_Label
174:                                        hs.Data.wp_Label.BackImageFileURL = ""
175:                                        hs.Data.wp_Label.BackImageFile = ta.ActString
176:                                        hs.UnSelectedImage = Nothing
177:                                        hs.Selected = False
178:                                    Case widget_types.HS_Image
179:                                        hs.Data.wp_Image.ImageFileURL = ""
180:                                        hs.Data.wp_Image.ImageFile = ta.ActString
181:                                        hs.UnSelectedImage = Nothing
182:                                        hs.Selected = False
183:                                    Case widget_types.HS_ListBox
184:                                        hs.Data.wp_ListBox.BackImageFile = ta.ActString
185:                                        hs.UnSelectedImage = Nothing
186:                                        hs.Selected = False
187:                                    Case widget_types.WidgetGroup
188:                                        hs.Data.wp_Group.BackImageFile = ta.ActString
189:                                        hs.UnSelectedImage = Nothing
190:                                        hs.Selected = False
191:                                End Select
192:                            End If
193:                        Case Actions.Control_Set_URL_Norm
194:                            If ta.ActControlID > 0 Then
                                ' A missing target skips only this action.
                                Dim hs As HSButton
195:                                Try
196:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
197:                                Catch ex As Exception
198:                                    hs = Nothing
199:                                End Try
200:                                If hs Is Nothing Then Exit Select
201:                                Select Case hs.Data.WidgetType
                                    ' For an HTML label the string becomes the label text
                                    ' rather than an image URL. Both label paths reset
                                    ' UnSelectedImage and Selected.
                                    Case widget_types.HS_Label
202:                                        If hs.Data.wp_Label._IsHTML Then
203:                                            hs.Data.wp_Label.Text = ta.ActString
204:                                        Else
205:                                            hs.Data.wp_Label.BackImageFile = ""
206:                                            hs.Data.wp_Label.BackImageFileURL = ta.ActString
207:                                        End If
208:                                        hs.UnSelectedImage = Nothing
209:                                        hs.Selected = False
210:                                    Case widget_types.HS_Image
211:                                        hs.Data.wp_Image.ImageFile = ""
212:                                        hs.Data.wp_Image.ImageFileURL = ta.ActString
213:                                        hs.UnSelectedImage = Nothing
214:                                        hs.Selected = False
215:                                End Select
216:                            End If
217:                        Case Actions.Control_Set_RSS_Index
218:                            If ta.ActControlID > 0 Then
                                ' A missing target skips only this action.
                                Dim hs As HSButton
219:                                Try
220:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
221:                                Catch ex As Exception
222:                                    hs = Nothing
223:                                End Try
224:                                If hs Is Nothing Then Exit Select
225:                                Select Case hs.Data.WidgetType
                                    ' CInt on a non-numeric ActString throws into the outer
                                    ' handler. That reports the error and abandons the rest of
                                    ' the list.
                                    Case widget_types.HS_Label
226:                                        hs.Data.RSSRowDeSel = CInt(ta.ActString)
227:                                        hs.Selected = False
228:                                End Select
229:                            End If
230:                        Case Actions.Control_Next_RSS_Index
231:                            If ta.ActControlID > 0 Then
                                ' A missing target skips only this action.
                                Dim hs As HSButton
232:                                Try
233:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
234:                                Catch ex As Exception
235:                                    hs = Nothing
236:                                End Try
237:                                If hs Is Nothing Then Exit Select
238:                                Select Case hs.Data.WidgetType
                                    ' The row index only grows here. No upper bound or wrap is
                                    ' applied in this method.
                                    Case widget_types.HS_Label
239:                                        hs.Data.RSSRowDeSel += 1
240:                                        hs.Selected = False
241:                                End Select
242:                            End If
243:                        Case Actions.Control_Set_Text
244:                            If ta.ActControlID > 0 Then
                                ' A missing target skips only this action.
                                Dim hs As HSButton
245:                                Try
246:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
247:                                Catch ex As Exception
248:                                    hs = Nothing
249:                                End Try
250:                                If hs Is Nothing Then Exit Select
251:                                Select Case hs.Data.WidgetType
                                    ' Only labels take the text. Other widget types are
                                    ' ignored.
                                    Case widget_types.HS_Label
252:                                        hs.Data.wp_Label.Text = ta.ActString
253:                                        hs.Selected = False
254:                                End Select
255:                            End If
256:                        Case Actions.Control_Activate 'no loop issues
257:                            If ta.ActControlID > 0 Then
                                ' Selected is set before the nested call. ActionBusy is
                                ' cleared first so the top guard does not reject the call if
                                ' the target is this widget or the flag is shared. After the
                                ' call returns, the flag is off while this list carries on.
                                Dim hs As HSButton
258:                                Try
259:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
260:                                Catch ex As Exception
261:                                    hs = Nothing
262:                                End Try
263:                                If hs Is Nothing Then Exit Select
264:                                hs.Selected = True
265:                                ActionBusy = False
266:                                hs.HandleAction(True, False)
267:                            End If
268:                        Case Actions.Control_DeActivate 'no loop issues
269:                            If ta.ActControlID > 0 Then
                                ' Mirrors Control_Activate with the DeActive list. Drop list
                                ' and list box targets skip that list at the top, so only
                                ' their Selected changes.
                                Dim hs As HSButton
270:                                Try
271:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
272:                                Catch ex As Exception
273:                                    hs = Nothing
274:                                End Try
275:                                If hs Is Nothing Then Exit Select
276:                                hs.Selected = False
277:                                ActionBusy = False
278:                                hs.HandleAction(False, False)
279:                            End If
280:                        Case Actions.Control_TriggerChange
281:                            If ta.ActControlID > 0 Then
                                ' Only text boxes react. Other targets are ignored.
                                Dim hs As HSButton
282:                                Try
283:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
284:                                Catch ex As Exception
285:                                    hs = Nothing
286:                                End Try
287:                                If hs Is Nothing Then Exit Select
288:                                If hs.Data.WidgetType = widget_types.HS_TextBox Then
289:                                    hs.ForceTextChange()
290:                                End If
291:                            End If
292:                        Case Actions.Control_Append_Text 'no loop issues
293:                            If ta.ActControlID > 0 Then
294:                                If ta.ActString Is Nothing Then ta.ActString = ""
295:                                If ta.ActString = "" Then Exit Select
                                ' An empty or Nothing ActString skips this action. A missing
                                ' target ends the whole list through Exit For, not just this
                                ' action. The "|-|" marker is stripped before the text is
                                ' appended.
                                Dim hs As HSButton
296:                                Try
297:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
298:                                Catch ex As Exception
299:                                    hs = Nothing
300:                                End Try
301:                                If hs Is Nothing Then Exit For
302:                                If hs.Data.WidgetType = widget_types.HS_TextBox Then
303:                                    hs.AppendText(Replace(ta.ActString, "|-|", ""))
304:                                End If
305:                            End If
306:                        Case Actions.Control_Clear_Text 'no loop issues
307:                            If ta.ActControlID > 0 Then
                                ' A missing target ends the whole list through Exit For. Only
                                ' text boxes are cleared.
                                Dim hs As HSButton
308:                                Try
309:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
310:                                Catch ex As Exception
311:                                    hs = Nothing
312:                                End Try
313:                                If hs Is Nothing Then Exit For
314:                                If hs.Data.WidgetType = widget_types.HS_TextBox Then
315:                                    hs.ClearText()
316:                                End If
317:                            End If
318:                        Case Actions.Control_ActDeActToggle
319:                            If ta.ActControlID > 0 Then
                                ' Activates the target, waits 500 ms, then deactivates it.
                                ' Thread.Sleep blocks this thread with no DoEvents, so the
                                ' panel does not respond during the wait. A missing target or
                                ' shutdown ends the whole list.
                                Dim hs As HSButton
320:                                Try
321:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
322:                                Catch ex As Exception
323:                                    hs = Nothing
324:                                End Try
325:                                If hs Is Nothing Then Exit For
326:                                If ShuttingDown Then Exit For
327:                                hs.Selected = True
328:                                ActionBusy = False
329:                                hs.HandleAction(True, False)
330:                                System.Threading.Thread.Sleep(500)
331:                                hs.Selected = False
332:                                ActionBusy = False
333:                                hs.HandleAction(False, False)
334:                            End If
335:                        Case Actions.Control_Select 'no loop issues
336:                            If ta.ActControlID > 0 Then
                                ' Only sets Selected. Unlike Control_Activate, no action list
                                ' runs on the target. A missing target ends the whole list.
                                Dim hs As HSButton
337:                                Try
338:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
339:                                Catch ex As Exception
340:                                    hs = Nothing
341:                                End Try
342:                                If hs Is Nothing Then Exit For
343:                                hs.Selected = True
344:                            End If
345:                        Case Actions.Control_Deselect 'no loop issues
346:                            If ta.ActControlID > 0 Then
                                ' Only clears Selected. No DeActive list runs on the target. A
                                ' missing target ends the whole list.
                                Dim hs As HSButton
347:                                Try
348:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
349:                                Catch ex As Exception
350:                                    hs = Nothing
351:                                End Try
352:                                If hs Is Nothing Then Exit For
353:                                hs.Selected = False
354:                            End If
355:                        Case Actions.Control_Hide, Actions.Control_UnHide 'no loop issues
356:                            If ta.ActControlID > 0 Then
                                ' A missing target ends the whole list through Exit For.
                                Dim hs As HSButton
357:                                Try
358:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
359:                                Catch ex As Exception
360:                                    hs = Nothing
361:                                End Try
362:                                If hs Is Nothing Then Exit For
363:                                If ac = Actions.Control_Hide Then
364:                                    hs.HideUnHide(True)
365:                                Else
366:                                    hs.HideUnHide(False)
367:                                End If
368:                            End If
369:                        Case Actions.Control_Set_Filter 'no loop issues
370:                            If ta.ActControlID > 0 Then
                                ' A missing target ends the whole list. The filter text is
                                ' written to the list box settings and Selected is forced
                                ' False.
                                Dim hs As HSButton
371:                                Try
372:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
373:                                Catch ex As Exception
374:                                    hs = Nothing
375:                                End Try
376:                                If hs Is Nothing Then Exit For
377:                                hs.Data.wp_ListBox._Filter = ta.ActString
378:                                hs.Selected = False
379:                            End If
380:                        Case Actions.Control_AdjustLevelUp, Actions.Control_AdjustLevelDown 'no loop issues
381:                            If ta.ActControlID > 0 Then
                                ' When this widget is a track bar and the target is a list
                                ' box, the bar value becomes the list's top visible row. For a
                                ' track bar aimed at any other widget, GoTo 399 jumps to the
                                ' AdjustLevel path. Up passes ActValue as stored. Down always
                                ' passes a negative step: ActValue 5 or -5 both become -5.
                                ' Errors in either path are dropped.
                                Dim hs As HSButton
382:                                Try
383:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
384:                                Catch ex As Exception
385:                                    hs = Nothing
386:                                End Try
387:                                If hs Is Nothing Then Exit For
388:                                If Data.WidgetType = widget_types.HS_TrackBar Then
389:                                    Try
390:                                        If hs.Data.WidgetType = widget_types.HS_ListBox Then
391:                                            hs.ControlListBox.TopIndex = ControlTrackBar.Value
392:                                            hs.ControlListBox.Refresh()
393:                                        Else
394:                                            GoTo 399
395:                                        End If
396:                                    Catch ex As Exception
397:                                    End Try
398:                                Else
399:                                    Try
400:                                        If ac = Actions.Control_AdjustLevelUp Then
401:                                            hs.AdjustLevel(ta.ActValue, Me)
402:                                        Else
403:                                            hs.AdjustLevel(0 - Math.Abs(ta.ActValue), Me)
404:                                        End If
405:                                    Catch ex As Exception
406:                                    End Try
407:                                End If
408:                            End If
409:                        Case Actions.Control_Disable, Actions.Control_Enable 'no loop issues
410:                            If ta.ActControlID > 0 Then
                                ' A missing target ends the whole list through Exit For.
                                Dim hs As HSButton
411:                                Try
412:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
413:                                Catch ex As Exception
414:                                    hs = Nothing
415:                                End Try
416:                                If hs Is Nothing Then Exit For
417:                                If ac = Actions.Control_Enable Then
418:                                    hs.DisableEnable(True)
419:                                Else
420:                                    hs.DisableEnable(False)
421:                                End If
422:                            End If
423:                        Case Actions.Pause_Wait
424:                            If ta.ActValue > 0 Then
425:                                If ta.ActValue > 120000 Then ta.ActValue = 120000
426:                                Dim loopCount As Integer = ta.ActValue / 10
427:
428:                                If loopCount > 0 Then
429:                                    For i As Integer = 1 To loopCount
430:                                        If ShuttingDown Then GoTo 880
431:                                        System.Threading.Thread.Sleep(10)
432:                                        Application.DoEvents()
433:                                    Next
434:                                End If
435:                            End If
436:                        Case Actions.Play_WAV 'no loop issues
437:                            If ta.ActString Is Nothing Then ta.ActString = ""
438:                            If ta.ActString.Trim = "" Then Continue For
439:                            If Not File.Exists(GF(ta.ActString.Trim)) Then Continue For
440:                            Try
441:                                MP = New SoundPlayer(GF(ta.ActString.Trim))
442:                                MP.Play()
443:                            Catch ex As Exception
444:                            End Try
461:                        Case Actions.Set_Volume 'no loop issues
462:                            Try
                                ' ActString is converted implicitly. Non-numeric text throws,
                                ' and the message box below reports it.
                                Dim volInt As Integer
463:                                volInt = ta.ActString
                                ' Scales a 0–100 percentage to the 16-bit range. 100 gives
                                ' 65535, and 50 gives 32767.5, which rounds to 32768. A
                                ' negative result throws when converted to UInteger and is
                                ' reported below.
                                Dim volLevel As Integer
464:                                volLevel = 655.35 * volInt
465:                                Dim channelLevel As UInteger = volLevel
                                ' waveOutSetVolume takes the left channel in the low word and
                                ' the right in the high word. Both get the same level: 65535
                                ' becomes &HFFFFFFFF.
                                Dim dwVolume As UInteger
466:                                dwVolume = channelLevel << &H10
467:                                dwVolume += channelLevel
468:                                waveOutSetVolume(IntPtr.Zero, dwVolume)
470:                            Catch ex As Exception
471:                                MsgBox("Error setting vol: " & ex.Message & " " & Err.Erl.ToString)
472:                            End Try
473:                        Case Actions.Events_Set_Selector_Back
474:                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
475:                            If hs IsNot Nothing Then
476:                                Select Case hs.events_display_mode
                                    ' Groups is the top level, so Back there changes nothing
                                    ' but still redraws.
                                    Case events_display_mode_values.display_groups
477:                                    Case events_display_mode_values.display_events
478:                                        hs.events_display_mode = events_display_mode_values.display_groups
479:                                        hs.ControlListBox.SelectedIndex = -1
480:                                End Select
481:                                hs.Draw(1, 1, 1, 1, False)
482:                            End If
483:                        Case Actions.Device_Set_Selector_Back
484:                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
485:                            If hs IsNot Nothing Then
486:                                Select Case hs.device_display_mode
                                    ' Back steps control to devices, devices to location 1,
                                    ' and location 1 to location 2. The first two steps
                                    ' restore the saved top row. Location 2 has no step and
                                    ' only redraws.
                                    Case device_display_mode_values.display_control
487:                                        hs.device_display_mode = device_display_mode_values.display_devices
488:                                        hs.ControlListBox.SelectedIndex = -1
489:                                        hs.ControlListBox.TopIndex = hs.ListDeviceIndex
490:                                    Case device_display_mode_values.display_devices
491:                                        hs.device_display_mode = device_display_mode_values.display_location1
492:                                        hs.ControlListBox.SelectedIndex = -1
493:                                        hs.ControlListBox.TopIndex = hs.ListLocation1Index
494:                                    Case device_display_mode_values.display_location1
495:                                        hs.device_display_mode = device_display_mode_values.display_location2
496:                                End Select
497:                                hs.Draw(1, 1, 1, 1, False)
498:                            End If
499:                        Case Actions.Device_Control 'no loop issues
500:                            ControlDevice(ta.ActDvEvRef, ta.ActControl_Data, ta.ActControl_Value, ta.ActControl_Type, ta.ActControl_Label)
501:                        Case Actions.Device_Control_With_Element 'no loop issues
502:                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
503:                            If hs IsNot Nothing Then
504:                                Try
505:                                    Dim selRow As Integer = hs.Data.wp_ListBox.SelectedIndex
506:                                    If selRow <> -1 Then
507:                                        Dim devRef As Integer = hs.Data.wp_ListBox.SelectValue(selRow).Substring(1)
508:                                        If devRef <> 0 Then
509:                                            If Data.WidgetType = widget_types.HS_TrackBar Then
510:                                                CAPIHandleStatus(devRef, "dimab", ControlTrackBar.Value)
511:                                            Else
512:                                                ControlDevice(devRef, ta.ActControl_Data, ta.ActControl_Value, ta.ActControl_Type, ta.ActControl_Label)
513:                                            End If
514:                                        End If
515:                                    End If
516:                                Catch ex As Exception
517:                                End Try
518:                            End If
519:                        Case Actions.Trigger_Event 'no loop issues
520:                            If ta.ActDvEvRef > 0 Then
521:                                If TriggerEvent(ta.ActDvEvRef, ta.ActString) = False Then
522:                                End If
523:                            End If
524:                        Case Actions.Control_Set_Alpha
525:                            If ta.ActControlID > 0 Then
                                ' Only image targets change, and only when this widget is a
                                ' track bar. Alpha is Value / Maximum scaled to 0–255. For
                                ' example, Maximum 200 and Value 50 give 0.25, which gives
                                ' 63.75, which rounds to 64.
                                Dim hs As HSButton
526:                                Try
527:                                    hs = Get_HSButton_By_ID(ta.ActControlID, Nothing)
528:                                Catch ex As Exception
529:                                    hs = Nothing
530:                                End Try
531:                                If hs Is Nothing Then Exit Select
532:                                Select Case hs.Data.WidgetType
                                    ' Select_Image(False) applies the new AlphaValue to the
                                    ' unselected image.
                                    Case widget_types.HS_Image
533:                                        If Data.WidgetType = widget_types.HS_TrackBar Then
534:                                            Dim maxval As Integer = Data.wp_TrackBar.Maximum
535:                                            Dim curVal As Double = ControlTrackBar.Value
536:                                            Dim pc As Double
537:                                            Try
538:                                                pc = curVal / maxval
539:                                            Catch ex As Exception
540:                                                pc = 0
541:                                            End Try
542:                                            Dim alpha As Integer = 255 * pc
543:                                            hs.Data.wp_Image.AlphaValue = alpha
544:                                            hs.Select_Image(False)
545:                                        End If
546:                                End Select
547:                            End If
548:                        Case Actions.Run_Script_With_Parms 'no loop issues
549:                            If ta.ActString Is Nothing Then ta.ActString = ""
550:                            If ta.ActString.Trim = "" Then Exit Select
551:                            If ta.ActScriptProc Is Nothing Then ta.ActScriptProc = ""
552:                            If ta.ActScriptProc.Trim = "" Then ta.ActScriptProc = "Main"
553:                            Dim parms As String = ""
554:                            For parmCount As Integer = 0 To 9
555:                                If ta.ActScriptParmControls(parmCount) > 0 Then
                                    ' Collects up to ten parameter widgets (slots 0 to 9) into
                                    ' one string. Parameters are joined by Chr(4). A drop list
                                    ' or list box adds its text, then Chr(7), then its value.
                                    ' A drop list showing "Kitchen" with value "12", followed
                                    ' by a text box holding "on", gives "Kitchen" & Chr(7) &
                                    ' "12" & Chr(4) & "on". A separator is added only after
                                    ' non-blank content, so a blank or missing widget shifts
                                    ' later parameters left rather than leaving an empty slot.
                                    ' The script name goes through ReplacementVars, and the
                                    ' procedure defaults to "Main".
                                    Dim hs As HSButton
556:                                    Try
557:                                        hs = Get_HSButton_By_ID(ta.ActScriptParmControls(parmCount), Nothing)
558:                                    Catch ex As Exception
559:                                        hs = Nothing
560:                                    End Try
561:                                    If hs IsNot Nothing Then
562:                                        If hs.Data.WidgetType = widget_types.HS_DropList Or hs.Data.WidgetType = widget_types.HS_ListBox Then
563:                                            If parms.Trim <> "" Then parms = parms & Chr(4)
564:                                            parms = parms & hs.GetTextValue & Chr(7) & hs.GetTextValueValue
565:                                        ElseIf hs.Data.WidgetType = widget_types.HS_TextBox Then
566:                                            If parms.Trim <> "" Then parms = parms & Chr(4)
567:                                            parms = parms & hs.GetTextValue
568:                                        Else
569:                                            Dim ctrlval As String = ""
570:                                            Dim cntrl As Control
571:                                            Try
572:                                                Select Case hs.Data.WidgetType
                                                    ' Buttons and labels send their shown text and track
                                                    ' bars their value. Any other type, or an empty
                                                    ' text, adds nothing.
                                                    Case widget_types.HS_Button
573:                                                        cntrl = hs.ControlButton
574:                                                        ctrlval = cntrl.Text
575:                                                    Case widget_types.HS_Label
576:                                                        cntrl = hs.ControlLabel
577:                                                        ctrlval = cntrl.Text
578:                                                    Case widget_types.HS_TrackBar
579:                                                        ctrlval = hs.ControlTrackBar.Value.ToString
580:                                                End Select
581:                                            Catch ex As Exception
582:                                            End Try
583:                                            If ctrlval <> "" Then
584:                                                If parms.Trim <> "" Then parms = parms & Chr(4)
585:                                                parms = parms & ctrlval
586:                                            End If
587:                                        End If
588:                                    End If
589:                                End If
590:                            Next
591:                            RunHSScript(ReplacementVars(ta.ActString), ta.ActScriptProc, parms)
592:                        Case Actions.Device_Set_Selector_Mode
593:                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
594:                            If hs IsNot Nothing Then
595:                                Select Case ta.ActString.ToLower
                                    ' Each mode resets both location filters to "All
                                    ' Locations" and scrolls to the top. Text that matches no
                                    ' case changes nothing. A Nothing ActString throws into
                                    ' the outer handler.
                                    Case "devices"
596:                                        hs.device_display_mode = device_display_mode_values.display_devices
597:                                        hs.ControlListBox.SelectedIndex = -1
598:                                        hs.ListLocation1 = "All Locations"
599:                                        hs.ListLocation2 = "All Locations"
600:                                        hs.ControlListBox.TopIndex = 0
601:                                        hs.Draw(1, 1, 1, 1, False)
602:                                    Case "location 1"
603:                                        hs.device_display_mode = device_display_mode_values.display_location1
604:                                        hs.ControlListBox.SelectedIndex = -1
605:                                        hs.ListLocation1 = "All Locations"
606:                                        hs.ListLocation2 = "All Locations"
607:                                        hs.ControlListBox.TopIndex = 0
608:                                        hs.Draw(1, 1, 1, 1, False)
609:                                    Case "location 2"
610:                                        hs.device_display_mode = device_display_mode_values.display_location2
611:                                        hs.ControlListBox.SelectedIndex = -1
612:                                        hs.ListLocation1 = "All Locations"
613:                                        hs.ListLocation2 = "All Locations"
614:                                        hs.ControlListBox.TopIndex = 0
615:                                        hs.Draw(1, 1, 1, 1, False)
616:                                End Select
617:                            End If
618:                        Case Actions.Music_PlaySelection To Actions.Music_SkipToTrack
619:                            If ta.Act_sKey Is Nothing Then ta.Act_sKey = ""
620:                            If ta.Act_sKey.Trim <> "" Then
621:                                Dim mi As MusicInfo = Nothing
622:                                mi = GetMusicInfo(ta.Act_sKey.Trim, ta.Act_iKey2)
623:                                If mi Is Nothing Then Exit Select
624:                                Select Case ac
                                    ' Paused sends command 3, playing sends 4 and stopped
                                    ' sends 1. Any other state sends nothing. The grouped
                                    ' transport commands below accept ActValue only from 1 to
                                    ' 12. After sending one, Exit For ends the whole action
                                    ' list.
                                    Case Actions.Music_TogglePlayPause
625:                                        If mi.b00_PlayerState = player_state_values.paused Then
626:                                            MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, 3, "")
627:                                        ElseIf mi.b00_PlayerState = player_state_values.playing Then
628:                                            MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, 4, "")
629:                                        ElseIf mi.b00_PlayerState = player_state_values.stopped Then
630:                                            MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, 1, "")
631:                                        End If
632:                                    Case Actions.Music_PlaySelection
633:                                        Try
634:                                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
635:                                            Select Case hs.Data.HS_Status_Ref_DeSel
                                                ' HS_Status_Ref_DeSel picks which PlayMusic argument
                                                ' receives the selected item: -400 the first, -402
                                                ' the second, -406 the third. Other values play
                                                ' nothing. A missing target throws and is dropped
                                                ' here.
                                                Case Music_Control.Control_PL_Artist
636:                                                    PlayMusic(mi.a0_PlugName.Trim, mi.a0_APINum, hs.ControlListBox.SelectedItem, "", "", "", "", "", "", "")
637:                                                Case Music_Control.Control_PL_Album
638:                                                    PlayMusic(mi.a0_PlugName.Trim, mi.a0_APINum, "", hs.ControlListBox.SelectedItem, "", "", "", "", "", "")
639:                                                Case Music_Control.Control_PL_Playlist
640:                                                    PlayMusic(mi.a0_PlugName.Trim, mi.a0_APINum, "", "", hs.ControlListBox.SelectedItem, "", "", "", "", "")
641:                                            End Select
642:                                        Catch ex As Exception
643:                                        End Try
644:                                    Case Actions.Music_Add_Track_To_Playlist
645:                                        Try
646:                                            Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
647:                                            Select Case hs.Data.HS_Status_Ref_DeSel
                                                ' In the tracks view, -409 adds the selected track
                                                ' using the last artist and album. -400 and -402
                                                ' pass the selected item as the first or second
                                                ' argument. -406 adds nothing.
                                                Case Music_Control.Control_PL_Selector
648:                                                    If hs.music_display_mode = music_display_mode_values.display_tracks Then
649:                                                        MusicAddTrackToPlaylist(mi.a0_PlugName.Trim, mi.a0_APINum, hs.LastArtist, hs.LastAlbum, hs.ControlListBox.SelectedItem)
650:                                                    End If
651:                                                Case Music_Control.Control_PL_Artist
652:                                                    MusicAddTrackToPlaylist(mi.a0_PlugName.Trim, mi.a0_APINum, hs.ControlListBox.SelectedItem, "", "")
653:                                                Case Music_Control.Control_PL_Album
654:                                                    MusicAddTrackToPlaylist(mi.a0_PlugName.Trim, mi.a0_APINum, "", hs.ControlListBox.SelectedItem, "")
655:                                                Case Music_Control.Control_PL_Playlist
                                                    'disallowed
656:                                            End Select
657:                                        Catch ex As Exception
658:                                        End Try
659:                                    Case Actions.Music_Shuffle_Shuffle
660:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "1")
661:                                    Case Actions.Music_Shuffle_Order
662:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "2")
663:                                    Case Actions.Music_Shuffle_Sort
664:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "3")
665:                                    Case Actions.Music_Repeat_Off
666:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "0")
667:                                    Case Actions.Music_Repeat_One
668:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "1")
669:                                    Case Actions.Music_Repeat_All
670:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "2")
671:                                    Case Actions.Music_Mute_On, Actions.Music_Mute_Off, Actions.Music_Play, Actions.Music_Pause, Actions.Music_PlayIfPaused, Actions.Music_PauseIfPlaying, Actions.Music_Stop, Actions.Music_Next_Track, Actions.Music_Prev_Track, Actions.Music_Volume_Up, Actions.Music_Volume_Down
672:                                        If ta.ActValue < 1 Or ta.ActValue > 12 Then Continue For
673:                                        MusicCommand(mi.a0_PlugName.Trim, mi.a0_APINum, ta.ActValue, "")
674:                                        Exit For
675:                                    Case Actions.Music_Set_Selector_Back
676:                                        Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
677:                                        If hs IsNot Nothing Then
678:                                            Select Case hs.BackTo
                                                ' BackTo names the view that Back opens next. Each
                                                ' step shows that view, restores its saved top row
                                                ' and filter, and sets BackTo one level up. The
                                                ' chain runs albums, artists, genres, categories,
                                                ' then -1. Playlists go back to categories. A BackTo
                                                ' of -1 or any unlisted value does nothing.
                                                Case music_display_mode_values.display_albums
679:                                                    hs.BackTo = music_display_mode_values.display_artists
680:                                                    hs.music_display_mode = music_display_mode_values.display_albums
681:                                                    hs.ListPlaylist = ""
682:                                                    hs.ControlListBox.SelectedIndex = -1
683:                                                    hs.ControlListBox.TopIndex = hs.ListAlbumTopIndex
684:                                                    hs.Data.wp_ListBox._Filter = hs.ListAlbumFilter
685:                                                    hs.Draw(1, 1, 1, 1, False)
686:                                                Case music_display_mode_values.display_playlists
687:                                                    hs.BackTo = music_display_mode_values.display_categories
688:                                                    hs.music_display_mode = music_display_mode_values.display_playlists
689:                                                    hs.ControlListBox.SelectedIndex = -1
690:                                                    hs.ControlListBox.TopIndex = 0
691:                                                    hs.Data.wp_ListBox._Filter = ""
692:                                                    hs.Draw(1, 1, 1, 1, False)
693:                                                Case music_display_mode_values.display_artists
694:                                                    hs.BackTo = music_display_mode_values.display_genres
695:                                                    hs.ListPlaylist = ""
696:                                                    hs.ListAlbum = ""
697:                                                    hs.music_display_mode = music_display_mode_values.display_artists
698:                                                    hs.ControlListBox.SelectedIndex = -1
699:                                                    hs.ControlListBox.TopIndex = hs.ListArtistTopIndex
700:                                                    hs.Data.wp_ListBox._Filter = hs.ListArtistFilter
701:                                                    hs.Draw(1, 1, 1, 1, False)
702:                                                Case music_display_mode_values.display_genres
703:                                                    hs.BackTo = music_display_mode_values.display_categories
704:                                                    hs.ListPlaylist = ""
705:                                                    hs.music_display_mode = music_display_mode_values.display_genres
706:                                                    hs.ControlListBox.TopIndex = hs.ListGenreTopIndex
707:                                                    hs.Data.wp_ListBox._Filter = hs.ListGenreFilter
708:                                                    hs.Draw(1, 1, 1, 1, False)
709:                                                Case music_display_mode_values.display_categories
710:                                                    hs.BackTo = -1
711:                                                    hs.music_display_mode = music_display_mode_values.display_categories
712:                                                    hs.ControlListBox.TopIndex = 0
713:                                                    hs.Data.wp_ListBox._Filter = ""
714:                                                    hs.Draw(1, 1, 1, 1, False)
715:                                            End Select
716:                                        End If
717:                                    Case Actions.Music_Set_Selector_Mode
718:                                        Dim hs As HSButton = Get_HSButton_By_ID(ta.ActControlID, Nothing)
719:                                        If hs IsNot Nothing Then
720:                                            hs.ListAlbum = "All Albums"
721:                                            hs.ListAlbumTopIndex = 0
722:                                            hs.ListArtist = "All Artists"
723:                                            hs.ListArtistTopIndex = 0
724:                                            hs.ListGenre = "All Genres"
725:                                            hs.ListGenreTopIndex = 0
726:                                            hs.Data.wp_ListBox.SelectedIndex = -1
727:                                            If hs.ControlListBox IsNot Nothing Then
728:                                                hs.ControlListBox.TopIndex = 0
729:                                            End If
730:                                            Select Case ta.ActString.ToLower
                                                ' Every mode first resets the album, artist and
                                                ' genre filters to their "All" values and scrolls to
                                                ' the top. Artists then clears the genre filter, and
                                                ' albums clears the artist filter. Text that matches
                                                ' no case keeps the current mode but still applies
                                                ' the resets and the slider sync.
                                                Case "categories"
731:                                                    hs.music_display_mode = music_display_mode_values.display_categories
732:                                                    hs.Draw(1, 1, 1, 1, False)
733:                                                Case "genres"
734:                                                    hs.music_display_mode = music_display_mode_values.display_genres
735:                                                    hs.Draw(1, 1, 1, 1, False)
736:                                                Case "artists"
737:                                                    hs.ListGenre = ""
738:                                                    hs.music_display_mode = music_display_mode_values.display_artists
739:                                                    If hs.ControlListBox IsNot Nothing Then
740:                                                        hs.ControlListBox.SelectedIndex = -1
741:                                                    End If
742:                                                    hs.Draw(1, 1, 1, 1, False)
743:                                                Case "albums"
744:                                                    hs.ListArtist = ""
745:                                                    hs.music_display_mode = music_display_mode_values.display_albums
746:                                                    If hs.ControlListBox IsNot Nothing Then
747:                                                        hs.ControlListBox.SelectedIndex = -1
748:                                                    End If
749:                                                    hs.Draw(1, 1, 1, 1, False)
750:                                                Case "tracks"
751:                                                    hs.music_display_mode = music_display_mode_values.display_tracks
752:                                                    If hs.ControlListBox IsNot Nothing Then
753:                                                        hs.ControlListBox.SelectedIndex = -1
754:                                                    End If
755:                                                    hs.Draw(1, 1, 1, 1, False)
756:                                                Case "playlists"
757:                                                    hs.music_display_mode = music_display_mode_values.display_playlists
758:                                                    hs.Draw(1, 1, 1, 1, False)
759:                                            End Select
760:                                            SyncSlidersToListBox(hs.ControlListBox)
761:                                        End If
762:                                End Select
763:                            End If
764:                        Case Actions.Therm_Set_Heat_Setpoint To Actions.Therm_Raise_Lower_Setpoint
765:                            If ta.Act_sKey Is Nothing Then ta.Act_sKey = ""
766:                            If ta.Act_sKey.Trim <> "" Then
767:                                Dim thermo As Thermostat = Nothing
768:                                Dim thermsen As ThermSensor = Nothing
769:                                Try
770:                                    thermo = HSThermostats(ta.Act_sKey.Trim & "_" & ta.Act_iKey1.ToString)
771:                                Catch ex As Exception
772:                                    thermo = Nothing
773:                                End Try
774:                                If thermo Is Nothing Then Exit Select
775:                                If thermo.Sensors Is Nothing Then Exit Select
776:                                If thermo.Sensors.Count = 0 Then Exit Select
777:                                Try
778:                                    thermsen = thermo.Sensors("K" & ta.Act_iKey2.ToString)
779:                                Catch ex As Exception
780:                                    thermsen = Nothing
781:                                End Try
782:                                If thermsen Is Nothing Then Exit Select
783:
784:                                Dim response As String = ""
785:                                Dim parms As String = ta.Act_sKey.Trim & "|" & ta.Act_iKey1.ToString & "|" & ta.Act_iKey2.ToString
786:                                Dim reqvals(4) As String
787:
788:                                For i2 As Integer = 0 To 4
789:                                    reqvals(i2) = "-1"
790:                                Next
791:
792:                                Select Case ac
                                    ' reqvals holds heat, cool, mode, fan and hold in slots 0
                                    ' to 4. "-1" leaves that value unchanged, and nothing is
                                    ' sent unless at least one slot is set. Raising the cool
                                    ' setpoint by 2 from 74 sends "key|1|2|-1|76|-1|-1|-1"
                                    ' after THERMOSTATCOMMAND. A current setpoint below 10
                                    ' makes that setpoint action send nothing. Raise and lower
                                    ' steps must be between -10 and 10. The new cool setpoint
                                    ' must be between -40 and 90. Raise_Lower_Setpoint checks
                                    ' only the heat setpoint before choosing by mode. The
                                    ' server reply is read but does not change anything.
                                    Case Actions.Therm_Raise_Lower_Cool_Setpoint
793:                                        If thermsen.Current_CoolSet < 10 Then
794:                                            Exit Select
795:                                        End If
796:                                        If ta.ActValue > -11 And ta.ActValue < 11 Then
797:                                            Dim newval As Double = thermsen.Current_CoolSet + ta.ActValue
798:                                            If newval > -41 And newval < 91 Then
799:                                                reqvals(1) = newval.ToString 'cool
800:                                            End If
801:                                        End If
802:
803:                                    Case Actions.Therm_Raise_Lower_Heat_Setpoint
804:                                        If thermsen.Current_HeatSet < 10 Then
805:                                            Exit Select
806:                                        End If
807:                                        If ta.ActValue > -11 And ta.ActValue < 11 Then
808:                                            Dim newval As Double = thermsen.Current_HeatSet + ta.ActValue
809:                                            reqvals(0) = newval.ToString 'heat
810:                                        End If
811:
812:                                    Case Actions.Therm_Raise_Lower_Setpoint
813:                                        If thermsen.Current_HeatSet < 10 Then
814:                                            Exit Select
815:                                        End If
816:                                        If ta.ActValue > -11 And ta.ActValue < 11 Then
817:                                            If thermsen.Current_Set_Mode = ThermSensor.Mode.Heat Then
818:                                                Dim newval As Double = thermsen.Current_HeatSet + ta.ActValue
819:                                                reqvals(0) = newval.ToString 'heat
820:                                            ElseIf thermsen.Current_Set_Mode = ThermSensor.Mode.Cool Then
821:                                                Dim newval As Double = thermsen.Current_CoolSet + ta.ActValue
822:                                                reqvals(1) = newval.ToString
823:                                            End If
824:                                        End If
825:
826:                                    Case Actions.Therm_Set_Cool_Setpoint
827:                                        If thermsen.Current_CoolSet < 10 Then Exit Select
828:                                        reqvals(1) = ta.ActDouble.ToString 'cool
829:                                    Case Actions.Therm_Set_Heat_Setpoint
830:                                        If thermsen.Current_HeatSet < 10 Then Exit Select
831:                                        reqvals(0) = ta.ActDouble.ToString 'heat
832:                                    Case Actions.Therm_Set_Fan
833:                                        If ta.ActValue >= 0 And ta.ActValue <= 1 Then
834:                                            reqvals(3) = ta.ActValue.ToString 'fan
835:                                        End If
836:                                    Case Actions.Therm_Set_Hold
837:                                        If ta.ActValue >= 0 And ta.ActValue <= 1 Then
838:                                            reqvals(4) = ta.ActValue.ToString 'hold
839:                                        End If
840:                                    Case Actions.Therm_Set_Mode
841:                                        If ta.ActValue >= 0 And ta.ActValue <= 4 Then
842:                                            reqvals(2) = ta.ActValue.ToString 'mode
843:                                        End If
844:                                    Case Actions.Therm_Next_Mode
                                        ' Next_Mode cycles 0 to 3 and wraps 3 back to 0, while
                                        ' Therm_Set_Mode accepts 0 to 4. Next_Fan sends 0 when
                                        ' the fan is on and 1 in every other state.
                                        Dim mode As Integer
845:                                        mode = thermsen.Current_Set_Mode + 1
846:                                        If mode > 3 Then
847:                                            mode = 0
848:                                        End If
849:                                        reqvals(2) = mode
850:                                    Case Actions.Therm_Next_Fan
851:                                        If thermsen.Current_Fan_Set = ThermSensor.FanMode.Fan_On Then
852:                                            reqvals(3) = "0" 'auto
853:                                        Else
854:                                            reqvals(3) = "1" 'on
855:                                        End If
856:                                End Select
857:                                Dim hasVals As Boolean = False
858:                                For i2 As Integer = 0 To 4
859:                                    If reqvals(i2) <> "-1" Then
860:                                        hasVals = True
861:                                        Exit For
862:                                    Else
863:                                    End If
                                Next
864:                                If hasVals Then
865:                                    Dim sid As Integer = MyHSClient.ServerCmd(HSClient.ServerCommand.COMMAND, "THERMOSTATCOMMAND", parms & "|" & Join(reqvals, "|"))
866:                                    response = MyHSClient.GetResponse(sid, 20)
867:                                    If response Is Nothing Then Exit Select
868:                                    If response.Trim = "" Then Exit Select
869:                                    If response.Trim.ToUpper = "OK" Then
870:                                    Else
871:                                        Try
872:                                        Catch ex As Exception
873:                                        End Try
874:                                    End If
875:                                End If
876:                            End If
877:                    End Select
878:                End If
879:            Next
880:            ActionBusy = False
881:        Catch ex As Exception
            ' An exception that escapes any action abandons the rest of the list. Clearing the
            ' flag here stops the ActionBusy guard from rejecting every later press. Erl reports
            ' the numeric label of the failing statement. For example, 226 means CInt failed on a
            ' non-numeric RSS index.
            ActionBusy = False
882:            MsgBox("HandleAction Exception: " & ex.Message & " at " & Erl().ToString)
883:        End Try
    End Sub

End Class
