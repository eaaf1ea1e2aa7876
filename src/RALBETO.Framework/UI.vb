Namespace Core.UI
    Public NotInheritable Class MessageBox
        ''' <summary>
        ''' Shows a Windows Forms message box and returns the button the user chose.
        ''' </summary>
        Public Shared Function Show(text As String, buttons As Windows.Forms.MessageBoxButtons) As Windows.Forms.DialogResult
            Return Windows.Forms.MessageBox.Show(text, String.Empty, buttons)
        End Function
    End Class

    Public NotInheritable Class MoldMap
        ''' <summary>
        ''' Size of a mold map image.
        ''' </summary>
        Public Shared ReadOnly StdSize As New Size(640, 480)
    End Class
End Namespace
