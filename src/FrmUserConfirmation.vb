''' <summary>
''' Stores the user's overwrite choices in two shared integers and then closes the form: Yes sets
''' each integer to 1 or 0 from its checkbox, and No sets both to 2.
''' </summary>
Public Class FrmUserConfirmation
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub BtnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNo.Click
        Try
            ' 2 marks a declined dialog, distinct from the 0 that Yes writes for an unchecked box.
            IntPubOverwriteRefRange = 2
            IntPubOverwriteWeakParam = 2
            Me.Close()
        Catch ex As Exception
            ErrorLog(ex, "BtnNo_Click", False)
        End Try
    End Sub
    Private Sub BtnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnYes.Click
        Try
            ' Only CheckState.Checked counts; an Indeterminate box also yields 0.
            If ChkOverRef.CheckState = CheckState.Checked Then
                IntPubOverwriteRefRange = 1
            Else
                IntPubOverwriteRefRange = 0
            End If

            If ChkOverWeakParam.CheckState = CheckState.Checked Then
                IntPubOverwriteWeakParam = 1
            Else
                IntPubOverwriteWeakParam = 0
            End If

            Me.Close()
        Catch ex As Exception
            ErrorLog(ex, "BtnYes_Click", False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every repaint, drawing a 2-pixel black rectangle over the panel's client area.
    ''' </summary>
    Private Sub pnlBorder_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlBorder.Paint
        pnlBorder.BorderStyle = BorderStyle.FixedSingle
        Using BorderPen As New Pen(Color.Black, 2)
            e.Graphics.DrawRectangle(BorderPen, pnlBorder.ClientRectangle)
        End Using
    End Sub
End Class
