' Moves itself to a fixed offset (443, 121) from TextLayoutForm when it loads; Command1 closes it,
' and any close sets TextLayoutForm.GBLINCANCELFLAG to True.
Partial Friend Class Form1
	Inherits System.Windows.Forms.Form
	
	Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Left = TextLayoutForm.Left + 443
		Me.Top = TextLayoutForm.Top + 121
	End Sub
	
	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		Me.Close()
	End Sub
	
	Private Sub Form1_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		TextLayoutForm.GBLINCANCELFLAG = True
	End Sub
End Class
