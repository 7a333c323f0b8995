''' <summary>
''' Draws a string with inline markup of the form "&lt;/TAG/text/&gt;" or "&lt;/TAG[size]/text/&gt;"
''' onto a Graphics. It advances x by each run's measured width and changes font, style or vertical
''' offset for tagged runs. SYM uses the Symbol font, TOP and BOT give smaller raised or lowered
''' text, BOLD, UNL, ITA and STO add a style, and any other tag keeps the base style. The y argument
''' is a baseline. For center or right alignment, Draw first runs a measuring-only pass that stores
''' the total width, then draws shifted by it.
''' </summary>
Public Class FString

  ''' <summary>
  ''' Style of the font last passed to Draw; every tagged run's font builds on it.
  ''' </summary>
  Private _FontStyle As System.Drawing.FontStyle
  Private _HorizontalAlignment As System.Windows.Forms.HorizontalAlignment = _
          Windows.Forms.HorizontalAlignment.Left
  ''' <summary>
  ''' Total width from the start x to the final advance, set by Draw's first pass.
  ''' </summary>
  Private _TextWidth As Single

  Public Property HorizontalAlignment() As System.Windows.Forms.HorizontalAlignment
    Get
      HorizontalAlignment = _HorizontalAlignment
    End Get
    Set(ByVal Value As System.Windows.Forms.HorizontalAlignment)
      _HorizontalAlignment = Value
    End Set
  End Property

  Public ReadOnly Property TextWidth() As Single
    Get
      TextWidth = _TextWidth
    End Get
  End Property

  ''' <summary>
  ''' x is the left, center or right anchor according to HorizontalAlignment, and y is the baseline
  ''' the text sits on.
  ''' </summary>
  Public Sub Draw(ByVal s As String, ByVal g As System.Drawing.Graphics, _
                  ByVal font As System.Drawing.Font, ByVal brush As System.Drawing.Brush, _
                  ByVal x As Single, ByVal y As Single)

    Dim s1 As String                      ' String blev opdelt i afsnit!
    Dim FontHeight As Single              ' Højde af font
    Dim FontsBaseToCellHeight As Integer  ' Font base til cell højde
    Dim FontCellHeight As Integer         ' Font cell højde
    Dim FontBaseline As Single            ' Separat beregnet font baseline
    Dim xa As Single = x                  ' Start x-koordinat
    Dim ya As Single = y                  ' Start y-koordinat
    Dim f As String                       ' Dele af samlet string
    Dim pf As Boolean                     ' Vis font ændret flag
    Dim fs As Single                      ' Fontstørrelse
    Dim sos As Integer                    ' Sub/Superscript indeks
    Dim sr As String                      ' Sub/Superscript tekst
    Dim t As System.Drawing.PointF = New PointF(0, 0)
    Dim sf As System.Drawing.StringFormat ' String format
    Dim vp1 As Integer                    ' "[" indeks
    Dim vp2 As Integer                    ' "]" indeks
    Dim fa As Integer                     ' start
    Dim fb As Integer                     ' slut
    Dim i As System.Drawing.Font          ' Tegn med dette font
    Dim FormatDefault As Boolean          ' Udskriv med default format

    sf = System.Drawing.StringFormat.GenericTypographic
    FormatDefault = False
    Dim FormatPasses As Integer = 1
    ' MeasureTrailingSpaces lets trailing spaces count in each run's width, so runs placed side by
    ' side keep their spacing.
    sf.FormatFlags = Drawing.StringFormatFlags.MeasureTrailingSpaces
    _FontStyle = font.Style

    ' Any exception, such as from markup missing "/" or "/>", ends the call without being
    ' rethrown.
    Try

      ' Left alignment draws in one pass; other alignments need a first pass with drawing off to
      ' learn the width.
      FormatDefault = _HorizontalAlignment = Windows.Forms.HorizontalAlignment.Left
      If FormatDefault = False Then FormatPasses = 2

      For ifp As Integer = 1 To FormatPasses

        s1 = s
        ' On the drawing pass, xa starts half the width left of x for center, or the whole width
        ' for right.
        If FormatDefault = True Then
          Select Case _HorizontalAlignment
            Case Windows.Forms.HorizontalAlignment.Center
              xa = x - (_TextWidth / 2)
            Case Windows.Forms.HorizontalAlignment.Right
              xa = x - _TextWidth
          End Select
        End If

        Do

          ya = y
          fs = font.Size
          pf = False

          sos = s1.IndexOf("</")

          ' Tilpas FontBaseline til FontBaseOffset 
          FontHeight = font.GetHeight(g)
          FontCellHeight = font.FontFamily.GetLineSpacing(font.Style)
          FontsBaseToCellHeight = font.FontFamily.GetCellAscent(font.Style)
          ' Offset is pixel height times ascent over line spacing, e.g. 20 px, ascent 1500,
          ' spacing 2000 gives 15; drawing at ya minus this puts the baseline on y.
          FontBaseline = FontHeight * FontsBaseToCellHeight / FontCellHeight

          ' Text before the next "</" uses the base font; with no tag left the rest is handled and
          ' the loop ends.
          If sos <> -1 Then

            If FormatDefault = True Then
              g.DrawString(s1.Substring(0, sos), font, brush, xa, ya - FontBaseline)
            End If
            xa += g.MeasureString(s1.Substring(0, sos), font, t, sf).Width

          Else

            If FormatDefault = True Then
              g.DrawString(s1, font, brush, xa, ya - FontBaseline)
            End If
            xa += g.MeasureString(s1, font, t, sf).Width
            Exit Do

          End If

          ' The tag name runs to the first "/" and the run text to the first "/>"; e.g.
          ' "H</BOT/2/>O" leaves "BOT/2/>O", giving f "BOT", sr "2" and "O" for the next round.
          s1 = s1.Substring(sos + 2)
          fa = s1.IndexOf("/")
          fb = s1.IndexOf("/>")
          f = s1.Substring(0, fa)

          ' A bracketed number sets the run's size, e.g. "TOP[5]" gives fs 5 and tag "TOP"; pf
          ' marks that a size was given.
          If f.IndexOf("["c) <> -1 Then

            vp1 = f.IndexOf("["c)
            vp2 = f.IndexOf("]"c)
            fs = CSng(f.Substring(vp1 + 1, vp2 - vp1 - 1))
            f = s1.Substring(0, vp1)
            pf = True

          End If

          sr = s1.Substring(fa + 1, fb - fa - 1)
          s1 = s1.Substring(fb + 2)

          Select Case f.ToUpper
            Case "SYM"
              i = New Drawing.Font("Symbol", fs, _FontStyle)
              ' Text after "#" is read as a character code and replaced by that single character.
              If sr.IndexOf("#") > -1 Then
                sr = Chr(CInt(sr.Substring(sr.IndexOf("#") + 1)))
              End If
              ' Symbol runs are raised by a tenth of their own measured height.
              ya -= (0.1 * g.MeasureString(sr, i, t, sf).Height)
            Case "TOP"
              ' Without an explicit size, TOP and BOT use 70% of the base size; clearing pf keeps
              ' the base font's baseline offset for the run.
              If pf = False Then
                i = New Drawing.Font(font.Name, CSng(font.Size * 0.7), _FontStyle)
              Else
                i = New Drawing.Font(font.Name, fs, _FontStyle)
                pf = False
              End If
              ' Raised by a fifth of the whole string's height in the base font; BOT lowers by
              ' half of it.
              ya -= g.MeasureString(s, font, t, sf).Height * 0.2
            Case "BOT"
              If pf = False Then
                i = New Drawing.Font(font.Name, CSng(font.Size * 0.7), _FontStyle)
              Else
                i = New Drawing.Font(font.Name, fs, _FontStyle)
                pf = False
              End If
              ya += g.MeasureString(s, font, t, sf).Height * 0.5

            Case "BOLD"
              i = New Drawing.Font(font.Name, fs, _FontStyle Or System.Drawing.FontStyle.Bold)
            Case "UNL"
              i = New Drawing.Font(font.Name, fs, _FontStyle Or System.Drawing.FontStyle.Underline)
            Case "ITA"
              i = New Drawing.Font(font.Name, fs, _FontStyle Or System.Drawing.FontStyle.Italic)
            Case "STO"
              i = New Drawing.Font(font.Name, fs, _FontStyle Or System.Drawing.FontStyle.Strikeout)
            Case Else
              i = New Drawing.Font(font.Name, fs, _FontStyle)
          End Select

          ' Only a sized run of another tag gets its own baseline offset; the next round
          ' recomputes it from the base font.
          If pf = True Then
            ' Tilpas FontBaseline til FontBaseOffset 
            FontHeight = i.GetHeight(g)
            FontCellHeight = i.FontFamily.GetLineSpacing(i.Style)
            FontsBaseToCellHeight = i.FontFamily.GetCellAscent(i.Style)
            FontBaseline = FontHeight * FontsBaseToCellHeight / FontCellHeight
          End If

          If FormatDefault = True Then
            g.DrawString(sr, i, brush, xa, ya - FontBaseline)
          End If
          ' Width is added on both passes, so the first pass's total matches what the second
          ' draws.
          xa += g.MeasureString(sr, i, t, sf).Width
          i.Dispose()

        Loop
        ' Only the first pass records the width; drawing is then on for any second pass.
        If ifp = 1 Then _TextWidth = xa - x
        FormatDefault = True

      Next

    Catch
    End Try
    sf.Dispose()

  End Sub

End Class
