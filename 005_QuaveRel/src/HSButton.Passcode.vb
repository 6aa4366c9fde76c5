' Guards opening a protected screen by showing the screen titled "Passcode" as a modal dialog and
' comparing the text typed there with the target screen's passcode. The search of ScreenCollection
' and the dialog both run under screenLockObj. LastScreenPasscode remembers a correct entry so
' later visits needing the same passcode skip the prompt, but only when AppData.PasscodeTimeout is
' nonzero.
Option Explicit On

Imports System.Math
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class HSButton

    ''' <summary>
    ''' Returns True when scr has no passcode or the entry matches; False when the passcode screen
    ''' is missing or unresolved, has no textbox, or the entry differs.
    ''' </summary>
    Private Function HandleScreenPasscode(ByVal scr As ScreenFormReal) As Boolean
        If scr.ScreenData.Passcode <> "" Then
            Dim frm As ScreenForm

            Dim PasscodeTextbox As HSButton = Nothing 'added in b46

            ActionBusy = False

            SyncLock screenLockObj
                Dim Passcode_Screen As ScreenFormReal
                Dim Widg As HSButton
                Dim WG As HSButton

                For Each frm In ScreenCollection
                    If frm.ScreenData.ScreenTitle = "Passcode" Then 'found passcode screen, so pop it.

                        Passcode_Screen = Get_ScreenFormReal(frm)
                        If Passcode_Screen Is Nothing Then Return False 'added in b46 - crashfix

                        ' If the screen holds several textboxes, directly or inside widget groups,
                        ' the last one visited is used.
                        For Each widg In Passcode_Screen.HSControls
                            If widg.Data.WidgetType = widget_types.WidgetGroup Then
                                'see if one of the widgets there is a passcode textbox:
                                For Each WG In widg.Data.wp_Group.WidgetCollection
                                    If WG.Data.WidgetType = widget_types.HS_TextBox Then
                                        PasscodeTextbox = WG
                                    End If
                                Next
                            Else
                                If widg.Data.WidgetType = widget_types.HS_TextBox Then
                                    PasscodeTextbox = widg
                                End If
                            End If
                        Next

                        If PasscodeTextbox Is Nothing Then
                            MsgBox("Passcode screen was found, but the screen does not contain a textbox.", MsgBoxStyle.Critical)
                            Return False
                        End If

                        ' A remembered passcode equal to this screen's passcode grants access
                        ' without the dialog; an empty remembered value never matches.
                        If LastScreenPasscode <> "" AndAlso LastScreenPasscode = scr.ScreenData.Passcode Then
                            Return True
                        End If


                        ' Clears the stored text so a previous entry is not shown or reused.
                        PasscodeTextbox.Data.wp_TextBox.Text = ""

                        PasscodeTextbox.Select_TextBox(False)

                        Passcode_Screen.ShowDialog() 'stops thread until passcode screen is closed

                        ' The control's text is read after the dialog closes, so whatever was
                        ' typed decides the result.
                        If PasscodeTextbox.ControlTextBox.Text = scr.ScreenData.Passcode Then 'correct passcode was entered.

                            ' A zero timeout clears the memory, so every visit prompts again.
                            If AppData.PasscodeTimeout <> 0 Then
                                LastScreenPasscode = PasscodeTextbox.Data.wp_TextBox.Text
                            Else
                                LastScreenPasscode = ""
                            End If

                            Return True
                        Else
                            'incorrect passcode was entered.
                            Return False
                        End If

                    End If
                Next
            End SyncLock
            ' Reached only when no screen is titled "Passcode".
            Return False
        Else
            Return True
        End If
    End Function




End Class
