' Stand-in for ComponentOne's C1SizerLight: when the form's size changes, its controls' bounds and
' fonts scale in the same ratio.
Namespace Global.C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Private mForm As Form
        Private mSize As Size

        Public Sub New(ByVal poContainer As IContainer)
            poContainer.Add(Me)
        End Sub

        Public Sub SetAutoResize(ByVal poForm As Form, ByVal pbAutoResize As Boolean)
            mForm = poForm
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ' The form's layout is complete here: its size is the one the controls were laid out for.
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            mSize = mForm.ClientSize
            AddHandler mForm.Resize, AddressOf Form_Resize
        End Sub

        Private Sub Form_Resize(ByVal sender As Object, ByVal e As EventArgs)
            If mForm.ClientSize.Width = 0 OrElse mForm.ClientSize.Height = 0 Then Exit Sub
            Dim fX As Single = mForm.ClientSize.Width / mSize.Width
            Dim fY As Single = mForm.ClientSize.Height / mSize.Height
            For Each oControl As Control In mForm.Controls
                oControl.SetBounds(oControl.Left * fX, oControl.Top * fY, oControl.Width * fX, oControl.Height * fY)
                oControl.Font = New Font(oControl.Font.FontFamily, oControl.Font.Size * fY, oControl.Font.Style)
            Next
            mSize = mForm.ClientSize
        End Sub
    End Class
End Namespace
