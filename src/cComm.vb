' Helpers the forms share: the INI file of the project, picture scaling and the size lists.
Namespace Global.PBComm
    Public Class cComm

        ''' <summary>
        ''' Returns the value of key in [section] of the INI file at path, or defaultValue as text
        ''' when the file, the section or the key is missing. Names match without regard to case.
        ''' </summary>
        Public Function INI_Read(ByVal section As String, ByVal key As String, ByVal path As String, ByVal defaultValue As Object) As String
            If System.IO.File.Exists(path) Then
                Dim inSection As Boolean
                For Each line As String In System.IO.File.ReadAllLines(path)
                    Dim t As String = line.Trim
                    If t.StartsWith("[") Then
                        inSection = String.Equals(t, "[" & section & "]", StringComparison.OrdinalIgnoreCase)
                    ElseIf inSection AndAlso t.IndexOf("=") > 0 AndAlso String.Equals(t.Substring(0, t.IndexOf("=")).Trim, key, StringComparison.OrdinalIgnoreCase) Then
                        Return t.Substring(t.IndexOf("=") + 1).Trim
                    End If
                Next
            End If
            Return CStr(defaultValue)
        End Function

        ''' <summary>
        ''' Sets key=value in [section] of the INI file at path: an existing key is replaced, a new
        ''' key goes at the end of its section, and a missing section or file is added.
        ''' </summary>
        Public Sub INI_Write(ByVal section As String, ByVal key As String, ByVal value As Object, ByVal path As String)
            Dim lines As New List(Of String)
            If System.IO.File.Exists(path) Then lines.AddRange(System.IO.File.ReadAllLines(path))
            Dim entry As String = key & "=" & CStr(value)
            Dim start As Integer = lines.FindIndex(Function(l) String.Equals(l.Trim, "[" & section & "]", StringComparison.OrdinalIgnoreCase))
            If start < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(entry)
            Else
                Dim i As Integer = start + 1
                Do While i < lines.Count AndAlso Not lines(i).Trim.StartsWith("[")
                    Dim t As String = lines(i).Trim
                    If t.IndexOf("=") > 0 AndAlso String.Equals(t.Substring(0, t.IndexOf("=")).Trim, key, StringComparison.OrdinalIgnoreCase) Then
                        lines(i) = entry
                        System.IO.File.WriteAllLines(path, lines.ToArray)
                        Exit Sub
                    End If
                    i += 1
                Loop
                lines.Insert(i, entry)
            End If
            System.IO.File.WriteAllLines(path, lines.ToArray)
        End Sub

        ''' <summary>
        ''' A new bitmap of the picture scaled by ratio, e.g. 0.5 halves both sides.
        ''' </summary>
        Public Function ResizedBitmap(ByVal ratio As Double, ByVal picture As Bitmap) As Bitmap
            Return New Bitmap(picture, Math.Max(1, CInt(picture.Width * ratio)), Math.Max(1, CInt(picture.Height * ratio)))
        End Function

        ''' <summary>
        ''' Adds the combo box's text to its list when the list does not hold it yet, so a size
        ''' typed once can be picked again.
        ''' </summary>
        Public Sub UpdateCombobox(ByVal combo As ComboBox)
            If combo.Text <> "" AndAlso Not combo.Items.Contains(combo.Text) Then combo.Items.Add(combo.Text)
        End Sub
    End Class
End Namespace
