''' <summary>
''' Holds a bitmap with a position and a size, and draws it onto the session's Graphics. Draw uses
''' the stored position. MoveUpAndDraw lifts the layer by the board offset and skips it once it
''' falls off the bottom. _size is stored and read but never used when drawing.
''' </summary>
Public NotInheritable Class ScrollLayer
    Private _position As System.Drawing.Point
    Private _size As System.Drawing.Size
    Private _image As System.Drawing.Bitmap

    Public Function GetImage() As System.Drawing.Bitmap
        Return _image
    End Function
    Public Sub SetImage(ByVal image As System.Drawing.Bitmap)
        _image = image
    End Sub
    Friend Sub SetPosition(ByVal x As Integer, ByVal y As Integer)
        Me._position.X = x
        Me._position.Y = y
    End Sub
    Public Function GetX() As Integer
        Return Me._position.X
    End Function
    Public Sub SetX(ByVal x As Integer)
        Me._position.X = x
    End Sub
    Public Function GetY() As Integer
        Return Me._position.Y
    End Function
    Public Sub SetY(ByVal y As Integer)
        Me._position.Y = y
    End Sub
    Public Function GetWidth() As Integer
        Return Me._size.Width
    End Function
    Public Sub SetWidth(ByVal width As Integer)
        Me._size.Width = width
    End Sub
    Public Function GetHeight() As Integer
        Return Me._size.Height
    End Function
    Public Sub SetHeight(ByVal height As Integer)
        Me._size.Height = height
    End Sub
    ''' <summary>
    ''' Shifts the layer up by 36 pixels per unit of player depth before drawing. For example, depth
    ''' 3 moves a layer at Y 800 to Y 692, and it is drawn because 692 is below 720.
    ''' </summary>
    Friend Sub MoveUpAndDraw()
        Dim location As System.Drawing.Point
        ' Point is a structure, so this copy is shifted and _position keeps its value.
        location = Me._position
        location.Y -= GameModule.Board._offset * 36
        ' Only a Y of 720 or more is skipped. A layer shifted above the top, at a negative Y, is
        ' still drawn.
        If location.Y < 720 Then
            Me.DrawAt(location)
        End If
    End Sub
    Friend Sub Draw()
        Me.DrawAt(Me._position)
    End Sub
    Friend Sub DrawAt(ByVal location As System.Drawing.Point)
        ' The image is drawn at its own pixel size, not at _size.
        Localization.Session.GetGraphics().DrawImage(Me._image, location.X, location.Y, Me._image.Width, Me._image.Height)
    End Sub
End Class
