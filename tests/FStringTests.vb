''' <summary>
''' Tests FString by drawing strings into a 400 by 100 white bitmap at the fixed point (200, 60).
''' Each test then checks either the bounding box of the non-white pixels or the exact PNG bytes.
''' Render is the shared drawing path; Ink measures placement from its result, and Png compares
''' whole images. The inputs cover tags of the form "&lt;/NAME/text/&gt;", with an optional
''' bracketed size after the name, and the malformed variants that must stop drawing. TextWidth is
''' only read after a Draw call on the same instance.
''' </summary>
Public Class FStringTests

  Private Const X As Single = 200
  Private Const Y As Single = 60

  ' Draws s with fs in DejaVu Sans 20 at (X, Y) on a white bitmap.
  Private Shared Function Render(ByVal s As String, Optional ByVal fs As FString = Nothing) As Bitmap
    If fs Is Nothing Then fs = New FString
    Render = New Bitmap(400, 100)
    Using g As Graphics = Graphics.FromImage(Render)
      g.Clear(Color.White)
      fs.Draw(s, g, New Font("DejaVu Sans", 20), Brushes.Black, X, Y)
    End Using
  End Function

  Private Shared Function Png(ByVal s As String) As Byte()
    Using ms As New IO.MemoryStream
      Render(s).Save(ms, Imaging.ImageFormat.Png)
      Return ms.ToArray()
    End Using
  End Function

  ' The bounds of the pixels that are not white.
  Private Shared Function Ink(ByVal bmp As Bitmap) As Rectangle
    ' The box starts inside out, with left and top at the far edges and right and bottom at -1, so
    ' the first non-white pixel sets all four; an all-white bitmap leaves left past right.
    Dim l As Integer = bmp.Width, t As Integer = bmp.Height, r As Integer = -1, b As Integer = -1
    For py As Integer = 0 To bmp.Height - 1
      For px As Integer = 0 To bmp.Width - 1
        If bmp.GetPixel(px, py).ToArgb() <> Color.White.ToArgb() Then
          l = Math.Min(l, px) : r = Math.Max(r, px) : t = Math.Min(t, py) : b = Math.Max(b, py)
        End If
      Next
    Next
    ' Adding one makes right and bottom exclusive, so a single ink pixel at (5, 7) gives a 1 by 1
    ' rectangle.
    Return Rectangle.FromLTRB(l, t, r + 1, b + 1)
  End Function

  <Fact>
  Public Sub Left_aligned_text_starts_at_x_with_its_baseline_on_y()
    Dim r As Rectangle = Ink(Render("xa"))
    ' The ink may start up to 3 pixels right of X or 1 pixel left of it, and may end between 1
    ' pixel above Y and 2 pixels below it.
    Assert.InRange(r.Left, X - 1, X + 3)
    Assert.InRange(r.Bottom, Y - 1, Y + 2)
  End Sub

  <Fact>
  Public Sub Centred_and_right_aligned_text_is_placed_around_and_before_x()
    Dim r As Rectangle = Ink(Render("x</BOLD/a/>", New FString With {.HorizontalAlignment = HorizontalAlignment.Right}))
    Assert.InRange(r.Right, X - 3, X + 1)
    r = Ink(Render("x</BOLD/a/>", New FString With {.HorizontalAlignment = HorizontalAlignment.Center}))
    Assert.InRange((r.Left + r.Right) / 2, X - 3, X + 3)
  End Sub

  <Fact>
  Public Sub TextWidth_is_the_same_for_every_alignment()
    Dim fs As New FString
    Render("x</BOLD/a/></TOP/2/>", fs)
    Dim w As Single = fs.TextWidth
    Assert.InRange(w, 20, 80)
    For Each a As HorizontalAlignment In New HorizontalAlignment() {HorizontalAlignment.Center, HorizontalAlignment.Right}
      fs.HorizontalAlignment = a
      Render("x</BOLD/a/></TOP/2/>", fs)
      ' The exact equality shows that alignment only moves where drawing starts and never changes
      ' the measured width.
      Assert.Equal(w, fs.TextWidth)
    Next
  End Sub

  <Theory>
  <InlineData("xa</BOLDxa")>
  <InlineData("xa</BOLD/xa")>
  <InlineData("xa</BOLD[big]/xa/>")>
  Public Sub A_malformed_tag_ends_drawing_and_keeps_what_was_drawn(ByVal s As String)
    ' The expected image is "xa" alone, so nothing from the bad tag onward, including the trailing
    ' "xa", may appear.
    Assert.Equal(Png("xa"), Png(s))
  End Sub

  <Fact>
  Public Sub TOP_is_raised_and_BOT_lowered_at_a_smaller_size()
    Dim plain As Rectangle = Ink(Render("xa"))
    Dim top As Rectangle = Ink(Render("</TOP/xa/>"))
    Dim bot As Rectangle = Ink(Render("</BOT/xa/>"))
    ' TOP ink must end more than 10 pixels above the plain ink and be shorter; BOT ink must end
    ' more than 5 pixels below it.
    Assert.True(top.Bottom < plain.Bottom - 10 AndAlso top.Height < plain.Height)
    Assert.True(bot.Bottom > plain.Bottom + 5 AndAlso bot.Height < plain.Height)
  End Sub

  <Fact>
  Public Sub A_size_after_the_name_sets_the_size_and_keeps_the_baseline()
    Dim r As Rectangle = Ink(Render("</BOLD[40]/xa/>"))
    Assert.True(r.Height > 1.5 * Ink(Render("</BOLD/xa/>")).Height)
    ' Even at size 40 the ink bottom stays within 1 pixel above or 4 pixels below Y.
    Assert.InRange(r.Bottom, Y - 1, Y + 4)
  End Sub

  <Theory>
  <InlineData("BOLD")>
  <InlineData("ITA")>
  <InlineData("UNL")>
  <InlineData("STO")>
  <InlineData("SYM")>
  Public Sub Each_style_tag_draws_other_than_the_plain_font(ByVal name As String)
    Assert.NotEqual(Png("xa"), Png("</" & name & "/xa/>"))
  End Sub

  <Fact>
  Public Sub An_unknown_name_draws_plain_and_a_code_stands_for_its_character()
    Assert.Equal(Png("xa"), Png("</FOO/xa/>"))
    ' Inside SYM, "#120" must render exactly like the letter x.
    Assert.Equal(Png("</SYM/x/>"), Png("</SYM/#120/>"))
  End Sub

End Class
