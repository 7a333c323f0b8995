' example.exe TEXT ALIGNMENT OUT.png: draws TEXT with FString in DejaVu Sans at the middle of a
' white bitmap, aligned Left, Center or Right on that point, saves the PNG and prints TextWidth.
Module Example

  Sub Main(ByVal args() As String)
    Dim fs As New FString
    fs.HorizontalAlignment = [Enum].Parse(GetType(System.Windows.Forms.HorizontalAlignment), args(1), True)
    Using bmp As New Bitmap(1600, 100), g As Graphics = Graphics.FromImage(bmp)
      g.Clear(Color.White)
      fs.Draw(args(0), g, New Font("DejaVu Sans", 20), Brushes.Black, 800, 60)
      bmp.Save(args(2), Imaging.ImageFormat.Png)
    End Using
    Console.WriteLine(fs.TextWidth)
  End Sub

End Module
