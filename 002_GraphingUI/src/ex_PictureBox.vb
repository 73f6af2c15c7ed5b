Imports DataStore
Imports System.Drawing.Imaging

''' <summary>
''' A PictureBox whose Image can be saved to a file. The Save image menu items of Utilities call
''' SaveImageAsFile with the format named by the item.
''' </summary>
Public Class ex_PictureBox
  Inherits PictureBox

  ''' <summary>
  ''' Asks for a file name and saves Image in the given format. Cancel saves nothing.
  ''' </summary>
  Public Sub SaveImageAsFile(ByVal format As ImageFormat)
    Dim extension As String = format.ToString.ToLower
    Dim dialog As New SaveFileDialog
    dialog.Title = Translator.Instance().tExportImageAs.Translated(0)
    dialog.Filter = format.ToString & " (*." & extension & ")|*." & extension
    dialog.DefaultExt = extension
    If dialog.ShowDialog() = DialogResult.OK Then
      Me.Image.Save(dialog.FileName, format)
    End If
    dialog.Dispose()
  End Sub

End Class
