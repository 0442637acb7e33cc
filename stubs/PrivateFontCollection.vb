''' <summary>
''' Stand-in for System.Drawing.Text.PrivateFontCollection under Mono, compiled only where the
''' build is not on Windows. libgdiplus cannot measure the families of a private collection
''' (Font.Height fails with FontFamilyNotFound), so each font is registered with fontconfig and
''' the installed family of its name is used instead.
''' </summary>
Namespace Drawing.Text
    Friend NotInheritable Class PrivateFontCollection
        Private _families As New List(Of System.Drawing.FontFamily)

        Friend ReadOnly Property Families As System.Drawing.FontFamily()
            Get
                Return _families.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Copies the font to a temporary file, adds that file to fontconfig's current
        ''' configuration and reads the font's family name from a real collection.
        ''' </summary>
        Friend Sub AddMemoryFont(ByVal memory As System.IntPtr, ByVal length As Integer)
            Dim data(length - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(memory, data, 0, length)
            Dim path As String = System.IO.Path.GetTempFileName()
            System.IO.File.WriteAllBytes(path, data)
            FcConfigAppFontAddFile(System.IntPtr.Zero, path)
            Using reader As New System.Drawing.Text.PrivateFontCollection
                reader.AddFontFile(path)
                _families.Add(New System.Drawing.FontFamily(reader.Families(0).Name))
            End Using
        End Sub

        Private Declare Function FcConfigAppFontAddFile Lib "libfontconfig.so.1" (ByVal config As System.IntPtr, ByVal file As String) As Integer
    End Class
End Namespace
