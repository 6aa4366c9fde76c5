<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class HSLabel
    Inherits System.Windows.Forms.Control

    'UserControl invalida a escluderebbe la distruzione dell'elenco dei componenti.
    'Utilizzato per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form.
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata mediante l'utilizzo di Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'HSLabel
        '
        Me.ResumeLayout(False)

    End Sub
End Class
