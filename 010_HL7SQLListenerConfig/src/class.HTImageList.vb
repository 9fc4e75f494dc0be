' Wraps one ImageList of 16 by 16 pixel, 32-bit images addressed by string key, adding each key
' once and answering lookups without throwing.
Imports System.Drawing
Imports System.Windows.Forms

Public Class clsHTImageList
   Public ImageListControl As ImageList

   Public Sub New()
      ImageListControl = New ImageList()
      With ImageListControl
         .ImageSize = New Size(16, 16)
         .ColorDepth = ColorDepth.Depth32Bit
         .TransparentColor = Color.Transparent
      End With
   End Sub

   Public Sub AddImage(ByVal strKey As String, ByVal oBitmap As Bitmap)
      Try
         With ImageListControl
            ' Adding an existing key is ignored, so the first bitmap registered under a key stays.
            If .Images.IndexOfKey(strKey) < 0 Then
               .Images.Add(strKey, oBitmap)
            End If
         End With
      Catch ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' Returns -1 both for an unknown key and when the lookup throws.
   ''' </summary>
   Public Function IndexOfKey(ByVal strKey As String) As Integer
      Try
         Return ImageListControl.Images.IndexOfKey(strKey)
      Catch ex As Exception
         Return -1
      End Try
   End Function

   Public Sub Clear()
      Try
         ImageListControl.Images.Clear()
      Catch ex As Exception
      End Try

   End Sub
End Class
