' Implements the main window of a WPF editor that lays polygon tiles on a work canvas (Zei). Each
' tile is a lage, an index from 0 to 23 into the koor point table and the Füllfarbfeld colour
' table, plus a centre. Tiles are kept in KachelListe and mirrored by one Polygon per entry among
' Zei's children, in the same order. A lage is taken "in hand" (Mausinhalt) by clicking one of
' three palette canvases, and a click on Zei stores it, optionally snapped to the marked tile. Pan
' and zoom never change tile data: tile polygons, marker and preview share the single
' MatrixTransform Transformer, so replacing its Matrix moves them all. Menu handlers load and save
' XML, CSV and SVG, shift or rotate the whole pattern and report bounds and counts.
Imports System.IO                               'für StreamReader, StreamWriter
Imports System.Text                             'für StringBuilder
Imports Microsoft.Win32                         'für OpenFileDialog
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class Hauptfenster
    Inherits System.Windows.Window

    ''' <summary>Merker für die Speicherung geänderter Daten</summary>
    Public Shared DatenSindVerändert As Boolean = False

    ''' <summary>Kennzeichnung der Koordinatendarstellung mit Dezimalpunkt</summary>
    Dim DP As New System.Globalization.NumberFormatInfo With {.NumberDecimalSeparator = "."}
    ''' <summary>Kultur festlegen</summary>
    Dim CI As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    ''' <summary>Größen von Kachelvierecken</summary>
    Private cos30 As Double = Math.Cos(Math.PI / 6)
    ''' <summary>
    ''' a is the base length, and b to t are fixed fractions of it, some multiplied by cos30 =
    ''' cos(π/6) ≈ 0.866. With a = 20, for example, d = 30 and n = 35 · 0.866 ≈ 30.31, the largest
    ''' of them. Class fields are initialised in declaration order, so cos30 and a must stay above
    ''' the fields that use them. The koor table is written in these names, so changing a rescales
    ''' every tile. The 60-pixel palette spacing and the SVG margin of 31 do not follow it, and a
    ''' also sets the pick radius used when marking by click.
    ''' </summary>
    Private a As Double = 20
    Private b As Double = a / 4
    Private c As Double = a * 3 / 4
    Private d As Double = a * 3 / 2
    Private e As Double = a * 5 / 4
    Private f As Double = a * 3 / 2 * cos30
    Private g As Double = a * cos30
    Private h As Double = a / 2 * cos30
    Private k As Double = a * 3 / 4 * cos30
    Private l As Double = a * 5 / 4 * cos30
    Private m As Double = a / 4 * cos30
    Private n As Double = a * 7 / 4 * cos30
    Private o As Double = a * 9 / 8
    Private p As Double = a * 5 / 8
    Private q As Double = a * 3 / 8
    Private r As Double = a * 11 / 8
    Private s As Double = a * 7 / 8
    Private t As Double = a / 8

    ''' <summary>Abmessungen für die Zeichnung der 24 Kachellagen in den Paletten</summary>
    Private koor As Double()() = {
        New Double() {0, -f, -b, -g, -c, -g, -c, 0, -d, h, -e, g, -b, g, 0, h, c, g, d, h, e, 0, c, 0, c, -g},
        New Double() {-k, -o, -k, -p, -l, -q, -k, q, -l, o, -k, r, m, s, m, q, l, q, n, -q, l, -p, k, -q, m, -o},
        New Double() {-o, -k, -s, -m, -o, m, -q, k, -q, n, t, n, p, k, q, m, o, -m, o, -l, p, -l, q, -k, -q, -l},
        New Double() {-f, 0, -g, b, -g, c, 0, c, h, d, g, e, g, b, h, 0, g, -c, h, -d, 0, -e, 0, -c, -g, -c},
        New Double() {-o, k, -p, k, -q, l, q, k, o, l, r, k, s, -m, q, -m, q, -l, -q, -n, -p, -l, -q, -k, -o, -m},
        New Double() {-k, o, -m, s, m, o, k, q, n, q, n, -t, k, -p, m, -q, -m, -o, -l, -o, -l, -p, -k, -q, -l, q},
        New Double() {0, f, b, g, c, g, c, 0, d, -h, e, -g, b, -g, 0, -h, -c, -g, -d, -h, -e, 0, -c, 0, -c, g},
        New Double() {k, o, k, p, l, q, k, -q, l, -o, k, -r, -m, -s, -m, -q, -l, -q, -n, q, -l, p, -k, q, -m, o},
        New Double() {o, k, s, m, o, -m, q, -k, q, -n, -t, -n, -p, -k, -q, -m, -o, m, -o, l, -p, l, -q, k, q, l},
        New Double() {f, 0, g, -b, g, -c, 0, -c, -h, -d, -g, -e, -g, -b, -h, 0, -g, c, -h, d, 0, e, 0, c, g, c},
        New Double() {o, -k, p, -k, q, -l, -q, -k, -o, -l, -r, -k, -s, m, -q, m, -q, l, q, n, p, l, q, k, o, m},
        New Double() {k, -o, m, -s, -m, -o, -k, -q, -n, -q, -n, t, -k, p, -m, q, m, o, l, o, l, p, k, q, l, -q},
        New Double() {0, -f, b, -g, c, -g, c, 0, d, h, e, g, b, g, 0, h, -c, g, -d, h, -e, 0, -c, 0, -c, -g},
        New Double() {-k, -o, -m, -s, m, -o, k, -q, n, -q, n, t, k, p, m, q, -m, o, -l, o, -l, p, -k, q, -l, -q},
        New Double() {-o, -k, -p, -k, -q, -l, q, -k, o, -l, r, -k, s, m, q, m, q, l, -q, n, -p, l, -q, k, -o, m},
        New Double() {-f, 0, -g, -b, -g, -c, 0, -c, h, -d, g, -e, g, -b, h, 0, g, c, h, d, 0, e, 0, c, -g, c},
        New Double() {-o, k, -s, m, -o, -m, -q, -k, -q, -n, t, -n, p, -k, q, -m, o, m, o, l, p, l, q, k, -q, l},
        New Double() {-k, o, -k, p, -l, q, -k, -q, -l, -o, -k, -r, m, -s, m, -q, l, -q, n, q, l, p, k, q, m, o},
        New Double() {0, f, -b, g, -c, g, -c, 0, -d, -h, -e, -g, -b, -g, 0, -h, c, -g, d, -h, e, 0, c, 0, c, g},
        New Double() {k, o, m, s, -m, o, -k, q, -n, q, -n, -t, -k, -p, -m, -q, m, -o, l, -o, l, -p, k, -q, l, q},
        New Double() {o, k, p, k, q, l, -q, k, -o, l, -r, k, -s, -m, -q, -m, -q, -l, q, -n, p, -l, q, -k, o, -m},
        New Double() {f, 0, g, b, g, c, 0, c, -h, d, -g, e, -g, b, -h, 0, -g, -c, -h, -d, 0, -e, 0, -c, g, -c},
        New Double() {o, -k, s, -m, o, m, q, k, q, n, -t, n, -p, k, -q, m, -o, -m, -o, -l, -p, -l, -q, -k, q, -l},
        New Double() {k, -o, k, -p, l, -q, k, q, l, o, k, r, -m, s, -m, q, -l, q, -n, -q, -l, -p, -k, -q, -m, -o}}

    ''' <summary>Füllfarbfeld für die 24 Kachellagen</summary>
    Private Füllfarbfeld As Color() = {
        Color.FromRgb(255, 0, 0), Color.FromRgb(192, 64, 0), Color.FromRgb(128, 128, 0), Color.FromRgb(64, 192, 0),
        Color.FromRgb(0, 255, 0), Color.FromRgb(0, 192, 64), Color.FromRgb(0, 128, 128), Color.FromRgb(0, 64, 192),
        Color.FromRgb(0, 0, 255), Color.FromRgb(64, 0, 192), Color.FromRgb(128, 0, 128), Color.FromRgb(192, 0, 64),
        Color.FromRgb(0, 255, 255), Color.FromRgb(64, 192, 255), Color.FromRgb(128, 128, 255), Color.FromRgb(192, 64, 255),
        Color.FromRgb(255, 0, 255), Color.FromRgb(255, 64, 192), Color.FromRgb(255, 128, 128), Color.FromRgb(255, 192, 64),
        Color.FromRgb(255, 255, 0), Color.FromRgb(192, 255, 64), Color.FromRgb(128, 255, 128), Color.FromRgb(64, 255, 192)}

    ''' <summary>Element für das Schwebebild einer Kachel</summary>
    Private Schwebekachel As New Polygon With {.Stroke = Brushes.Black, .StrokeThickness = 1, .RenderTransform = Transformer}

    ''' <summary>Element für das Schwebebild einer Kachel in der linken Palette</summary>
    Private SchwebekachelLi As New Polygon With {.Stroke = Brushes.Black, .StrokeThickness = 1}

    ''' <summary>Element für das Schwebebild einer Kachel in der oberen Palette</summary>
    Private SchwebekachelOb As New Polygon With {.Stroke = Brushes.Black, .StrokeThickness = 1}

    ''' <summary>Element für das Schwebebild einer Kachel in der rechten Palette</summary>
    Private SchwebekachelRe As New Polygon With {.Stroke = Brushes.Black, .StrokeThickness = 1}

    ''' <summary>Kachelliste</summary>
    Private KachelListe As New List(Of Kachel)

    ''' <summary>Kreis-Element für die Kreismarke</summary>
    Private Kreismarke As New EllipseGeometry With {.Center = New Point(0, 0), .RadiusX = 5, .RadiusY = 5}

    ''' <summary>Neues Pfad-Element für die Kreismarke</summary>
    Private Markierung As New Shapes.Path With {.Data = Kreismarke, .Stroke = Brushes.White, .Fill = Brushes.Black, .RenderTransform = Transformer}

    ''' <summary>Index der markierten Kachel</summary>
    Private iMarkierung As Integer = 0

    ''' <summary>Grundmatrix bei Nichtausführung von Pan und Zoom (Einheitsmatrix)</summary>
    Private Transformer As New MatrixTransform With {.Matrix = New Matrix(1, 0, 0, 1, 0, 0)}

    '''<summary>x-, y-Grenzen des Bildes</summary>
    Private BildLi, BildRe, BildUn, BildOb As Double
    '''<summary>Mittelpunkt des Bildes</summary>
    Private Fensterpunkt As Point

    ''' <summary>ZoomFenster ausführen, beim RMTaste-Down auswählen, bei RMTaste-Up prüfen und ausführen</summary>
    Private ReadOnly Auswahlrahmen As New Rectangle With {.Uid = "Auswahlrechteck", .Stroke = Brushes.Red, .StrokeThickness = 2}

    ''' <summary>
    ''' State of the right-button gesture on Zei. Keine means idle, Pan means a right drag without
    ''' modifier keys, and ZoomFenster means a drag with a modifier key that draws a selection box.
    ''' Zei_MouseRightButtonDown starts a gesture only from Keine, and right-button up or leaving
    ''' the canvas returns to Keine. Zei_MouseWheel also checks for Keine, so the wheel does not
    ''' zoom while a drag is running.
    ''' </summary>
    Public Enum Aktion
        Keine
        Pan
        ZoomFenster
    End Enum
    ''' <summary>Art der laufenden Aktion festlegen</summary>
    Private Maus As Aktion

    ''' <summary>Index - Mausinhalt</summary>
    Private Mausinhalt As Integer = -1
    ''' <summary>Klickpunkt RMT</summary>
    Private KlickpunktRe As Point
    ''' <summary>Transformations-Matrix des Pan-Verfahrens</summary>
    Private TransKlickX, TransKlickY As Double

    ''' <summary>
    ''' Starts as the file Kacheln.xml in the documents folder, so Speichern writes there and the
    ''' dialogs open in the documents folder until a file is opened.
    ''' </summary>
    Private LwPfadDatei As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "Kacheln.xml") 'Speicherort
    Private StatusDatei As String                                                                           'Anwendungsstatus

    ''' <summary>Kacheln an der Leinwand einsetzen</summary>
    Private Sub KachelpalettenNeuZeichnen()
        ' Each palette whose menu item is checked is cleared and rebuilt around the middle of its
        ' frame's ActualHeight or ActualWidth. Those sizes are only valid after layout, which is
        ' why this runs on Loaded, on SizeChanged and after AnsichtKachelpaletten has forced
        ' UpdateLayout. Clearing also drops a floating palette preview that was a child;
        ' MouseEnter adds it back while a tile is in hand.
        Dim yMitte As Double

        If KachelpaletteLi.IsChecked = True Then
            '--------------------------------------
            yMitte = RahmenLi.ActualHeight / 2        'Mitte der Höhe
            '--------------------------------------
            ZeiLinks.Children.Clear()                 'Kachel-Elemente löschen
            ' Lagen 0 to 11 fill the column at x = 35 and lagen 12 to 23 the column at x = 101,
            ' one row per k. Row k has its centre at yMitte − 330 + 60k, so centres run from 330
            ' above the middle to 330 below it. ZeiLinks_MouseUp inverts this layout with 360,
            ' 720, 60 and 68, so those numbers must change together with these.
            For k As Integer = 0 To 11
                KachelZeichnen(k, 35, yMitte - 330 + k * 60, ZeiLinks)
                KachelZeichnen(k + 12, 101, yMitte - 330 + k * 60, ZeiLinks)
            Next
        End If

        If KachelpaletteRe.IsChecked = True Then
            '--------------------------------------
            yMitte = RahmenRe.ActualHeight / 2        'Mitte der Höhe
            '--------------------------------------
            ZeiRechts.Children.Clear()                'Kachel-Elemente löschen
            ' The right palette uses exactly the same layout as the left one, so ZeiRechts_MouseUp
            ' can map clicks back with the same numbers.
            For k As Integer = 0 To 11
                KachelZeichnen(k, 35, yMitte - 330 + k * 60, ZeiRechts)
                KachelZeichnen(k + 12, 101, yMitte - 330 + k * 60, ZeiRechts)
            Next
        End If

        If KachelpaletteOb.IsChecked = True Then
            '--------------------------------------
            Dim xMitte As Double = RahmenOb.ActualWidth / 2       'Mitte der Breite
            '--------------------------------------
            ZeiOben.Children.Clear()                               'Kachel-Elemente löschen
            ' In the top palette, lagen 0 to 11 sit left of the middle with centres at xMitte −
            ' 700 + 60k (from −700 to −40). Lagen 12 to 23 sit right of it at xMitte + 40 + 60k
            ' (from 40 to 700). ZeiOben_MouseUp maps clicks back using the offsets 730 and 10,
            ' which depend on these.
            For k As Integer = 0 To 11
                KachelZeichnen(k, xMitte - 700 + k * 60, 34, ZeiOben)
                KachelZeichnen(k + 12, xMitte + 40 + k * 60, 34, ZeiOben)
            Next
        End If
    End Sub

    ''' <summary>Kachel einsetzen</summary>
    ''' <param name="lage">Lage der Kachel</param>
    ''' <param name="xMitte">x-Kachelmitte - relativ zum Bildelement</param>
    ''' <param name="yMitte">y-Kachelmitte - relativ zum Bildelement</param>
    ''' <param name="Leinwand">Zielelement</param>
    Private Sub KachelZeichnen(lage As Integer, xMitte As Double, yMitte As Double, Leinwand As Canvas)
        ' Each koor row holds 26 numbers, read as 13 x/y pairs relative to the tile centre. Adding
        ' xMitte and yMitte places the pairs in the target canvas's own coordinates: pattern units
        ' on Zei, pixels on a palette. The Polygon closes the outline from the last point back to
        ' the first.
        Dim PKachel As New PointCollection

        '--------------------------------------------------------------------
        '|        Punktkoordinaten absolut im ZieElement eintragen        |
        '--------------------------------------------------------------------
        For i As Integer = 0 To 24 Step 2
            Dim Ipunkt As Point
            Ipunkt.X = koor(lage)(i) + xMitte
            Ipunkt.Y = koor(lage)(i + 1) + yMitte
            PKachel.Add(Ipunkt)
        Next

        ' Füllfarbfeld holds one colour per lage, so lage must be 0 to 23 for both table lookups.
        ' Every tile of one lage gets the same fill, which is why the files store only lage and
        ' centre.
        Dim ZKachel As New Polygon With {.Stroke = Brushes.Black, .StrokeThickness = 1,
                                         .Fill = New SolidColorBrush(Füllfarbfeld(lage))}

        ZKachel.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen

        ' Only polygons on the work canvas Zei get the shared Transformer, so pan and zoom move
        ' the pattern while the palettes stay at pixel scale. All these polygons reference the
        ' same MatrixTransform instance, so a later assignment to Transformer.Matrix reaches every
        ' existing polygon without a redraw.
        If Leinwand.Equals(Zei) = True Then
            '-------------------------------------------------------
            ZKachel.IsHitTestVisible = True                               'Vordergrundelement
            ZKachel.RenderTransform = Transformer                         'Transformation durchführen
            '-------------------------------------------------------
        End If

        ' Appending at the end keeps the child index equal to the list index, provided callers add
        ' the list entry and draw it in the same order. ButtonLöschen_Klick relies on this when it
        ' removes child iMarkierung.
        Leinwand.Children.Add(ZKachel)        'Vieleckpaar hinzufügen
    End Sub

    ''' <summary>Alle Kacheln der Kachelliste neu einzeichnen, Markierung und Magnet ausschalten</summary>
    Private Sub KachellisteNeuZeichnen()
        ' The children are rebuilt in list order, so each polygon sits at the index of its
        ' KachelListe entry. The marker index returns to 0.
        Zei.Children.Clear()          'Kachel-Elemente löschen
        For i As Integer = 0 To KachelListe.Count - 1
            Dim Kache As Kachel = KachelListe(i)
            KachelZeichnen(Kache.lage, Kache.xMitte, Kache.yMitte, Zei)
        Next
        iMarkierung = 0              'Index zurücksetzen
        ' Clear has also taken the marker, the floating tile and any zoom box off Zei, so the
        ' toggles are unchecked to match the canvas.
        ToggleButtonMarkierung.IsChecked = False
        ToggleButtonMagnet.IsChecked = False
    End Sub

    '---------------------------------------------------
    '  Bildgrenzen berechnen
    '---------------------------------------------------
    Private Sub BildgrenzenBerechnen(ByRef BildLinks As Double, ByRef BildRechts As Double, ByRef BildOben As Double, ByRef BildUnten As Double)
        ' Bounds come from the tile outlines, not only the centres. For each tile the minimum and
        ' maximum of its koor offsets are found, shifted by its centre and merged into running
        ' totals. BildOben receives the smallest y because y grows downward. Example: a tile whose
        ' offsets span x −30 to 30 and whose centre has x 100 contributes x 70 to 130. An empty
        ' list returns zeros, so callers that divide by the width check Count first.
        Dim KachelLinks As Double              'zum Testen der Kacheln
        Dim KachelRechts As Double             'zum Testen der Kacheln
        Dim KachelUnten As Double              'zum Testen der Kacheln
        Dim KachelOben As Double               'zum Testen der Kacheln

        Dim lage As Integer
        Dim xKach, yKach As Double
        Dim xMitte, yMitte As Double

        '--------------------------------------------
        Dim xMinimum As Double = Double.MaxValue   'minimal möglicher Wert von x
        ' The totals start at the extreme Double values, so the first tile always replaces them.
        Dim xMaximum As Double = Double.MinValue   'maximal möglicher Wert von x
        Dim yMinimum As Double = Double.MaxValue   'minimal möglicher Wert von y
        Dim yMaximum As Double = Double.MinValue   'maximal möglicher Wert von y
        '--------------------------------------------

        If KachelListe.Count > 0 Then                     'anhand der Kachelliste durchgehen
            For ik As Integer = 0 To KachelListe.Count - 1
                '----------------------------------------------------
                KachelLinks = Double.MaxValue         'minimal mögliche x-Position
                KachelRechts = Double.MinValue        'maximal mögliche x-Position
                KachelUnten = Double.MaxValue         'minimal mögliche y-Position
                KachelOben = Double.MinValue          'maximal mögliche y-Position
                '-----------------------------------------------------
                lage = KachelListe(ik).lage
                For i As Integer = 0 To 24 Step 2
                    '--------------------------------------------------
                    xKach = koor(lage)(i)
                    yKach = koor(lage)(i + 1)
                    '--------------------------------------------------
                    KachelLinks = Math.Min(KachelLinks, xKach)
                    KachelRechts = Math.Max(KachelRechts, xKach)
                    KachelUnten = Math.Min(KachelUnten, yKach)
                    KachelOben = Math.Max(KachelOben, yKach)
                Next

                ' koor offsets are relative to the centre, so the centre is added only after the
                ' scan.
                xMitte = KachelListe(ik).xMitte         'Kachelmittelpunkt addieren
                yMitte = KachelListe(ik).yMitte
                KachelLinks += xMitte
                KachelRechts += xMitte
                KachelUnten += yMitte
                KachelOben += yMitte

                xMinimum = Math.Min(xMinimum, KachelLinks)
                xMaximum = Math.Max(xMaximum, KachelRechts)
                yMinimum = Math.Min(yMinimum, KachelUnten)
                yMaximum = Math.Max(yMaximum, KachelOben)
            Next
            '--------------------------------------------
            BildLinks = xMinimum
            BildRechts = xMaximum
            BildOben = yMinimum
            BildUnten = yMaximum
        Else
            ' With no tiles, all four bounds are zero, a zero-size picture.
            BildLinks = 0.0
            BildRechts = 0.0
            BildOben = 0.0
            BildUnten = 0.0
        End If
    End Sub

    '-----------------------------------------------
    '                Hauptfenster Ereignisse
    '-----------------------------------------------
    Private Sub Hauptfenster_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The palettes are first drawn once the window is loaded, when their frames have an actual
        ' size to centre on.
        KachelpalettenNeuZeichnen()
    End Sub

    Private Sub Hauptfenster_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Resizing the window moves the middles of the palette frames, so all checked palettes are
        ' rebuilt.
        KachelpalettenNeuZeichnen()
    End Sub

    Private Sub Hauptfenster_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' PreviewKeyDown is the tunnelling event, so these shortcuts reach the window before a
        ' focused control handles the key. Menu handlers are called directly with Nothing
        ' arguments; none of them reads sender or e.
        Select Case e.Key
            Case Input.Key.A
                MnZoomAlles(Nothing, Nothing)

            Case Input.Key.D1
                MnZoom1zu1(Nothing, Nothing)

            Case Input.Key.Escape
                ' Escape drops the tile in hand: Mausinhalt = −1 means nothing is held, and the
                ' preview is removed from whichever of the four canvases holds it. A WPF element
                ' can have only one parent, which is why each canvas has its own preview polygon.
                If Mausinhalt >= 0 Then
                    Mausinhalt = -1
                    If Me.Zei.Children.Contains(Schwebekachel) = True Then
                        Me.Zei.Children.Remove(Schwebekachel)
                    End If
                    If Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                        Me.ZeiLinks.Children.Remove(SchwebekachelLi)
                    End If
                    If Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                        Me.ZeiRechts.Children.Remove(SchwebekachelRe)
                    End If
                    If Me.ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                        Me.ZeiOben.Children.Remove(SchwebekachelOb)
                    End If
                End If

            Case Input.Key.S
                MnDateiSpeichern(Nothing, Nothing)

            Case Input.Key.B
                MnDateiBeenden(Nothing, Nothing)

            Case Input.Key.X
                ButtonLöschen_Klick(Nothing, Nothing)

            Case Input.Key.NumPad8             'Zur Vorgängerkachel drehen
                If Mausinhalt >= 0 Then
                    ' Mausinhalt steps back inside its own group of twelve, so the two groups
                    ' never mix. Example: 12 − 1 = 11 is caught by the first test and becomes 23,
                    ' and 0 − 1 = −1 becomes 11. Each preview present on a canvas is then rebuilt
                    ' at the current mouse position with the new outline and colour, so the change
                    ' shows before the mouse moves.
                    Mausinhalt -= 1
                    If Mausinhalt = 11 Then
                        Mausinhalt = 23
                    End If
                    If Mausinhalt = -1 Then
                        Mausinhalt = 11
                    End If

                    If Me.Zei.Children.Contains(Schwebekachel) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.Zei)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        Schwebekachel.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
                        Schwebekachel.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                    End If

                    If Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiLinks)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelLi.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelLi.Points = PKachel
                    End If

                    If Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiRechts)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelRe.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelRe.Points = PKachel
                    End If

                    If Me.ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiOben)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelOb.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelOb.Points = PKachel
                    End If
                End If

            Case Input.Key.NumPad2             'Zur Nachfolgerkachel drehen
                If Mausinhalt >= 0 Then
                    ' Forward step inside the group, mirroring NumPad8: 11 + 1 = 12 becomes 0, and
                    ' 23 + 1 = 24 becomes 12.
                    Mausinhalt += 1
                    If Mausinhalt = 12 Then
                        Mausinhalt = 0
                    End If
                    If Mausinhalt = 24 Then
                        Mausinhalt = 12
                    End If

                    If Me.Zei.Children.Contains(Schwebekachel) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.Zei)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        Schwebekachel.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        Schwebekachel.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
                    End If

                    If Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiLinks)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelLi.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelLi.Points = PKachel
                    End If

                    If Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiRechts)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelRe.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelRe.Points = PKachel
                    End If

                    If Me.ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                        Dim MPosi As Point = Mouse.GetPosition(Me.ZeiOben)
                        Dim xMitte As Double = MPosi.X
                        Dim yMitte As Double = MPosi.Y
                        Dim PKachel As New PointCollection
                        Dim Ipunkt As Point
                        For i As Integer = 0 To 24 Step 2
                            Ipunkt.X = koor(Mausinhalt)(i) + xMitte
                            Ipunkt.Y = koor(Mausinhalt)(i + 1) + yMitte
                            PKachel.Add(Ipunkt)
                        Next
                        SchwebekachelOb.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
                        SchwebekachelOb.Points = PKachel
                    End If
                End If

            Case Input.Key.NumPad4 'Zurück
                ' NumPad4 and NumPad6 move the marker through the list; both handlers do nothing
                ' while marking is off.
                Markierung_zurück(Nothing, Nothing)

            Case Input.Key.NumPad6 'Vor
                Markierung_vor(Nothing, Nothing)
        End Select  'Next Keydown
    End Sub

    Private Sub Hauptfenster_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
    End Sub

    Private Sub Hauptfenster_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
    End Sub

    Private Sub Hauptfenster_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseRightButtonUp
    End Sub

    '-----------------------------------------------
    ' Ereignisbehandlung für die Leinwand mit dem Bildelement
    '-----------------------------------------------
    Private Sub Zei_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Zei.MouseLeftButtonDown
        ' e.GetPosition(Zei) is in untransformed canvas pixels, but tiles are stored in pattern
        ' units. Matrix is a structure, so inverting the local copy leaves Transformer unchanged
        ' while mapping the click back. Example: zoom 2 and offset (100, 50) turn a click at (300,
        ' 250) into the pattern point (100, 100).
        Dim MPosi As Point = e.GetPosition(Zei)

        'Matrix für rücktransformierten Punkt berechnen
        Dim TransformMatrix As Matrix = Transformer.Matrix
        TransformMatrix.Invert()

        'Rücktransformierten Point für Einordnung in das Muster berechnen
        Dim LPosi As Point = Point.Multiply(MPosi, TransformMatrix)
        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y
        ' With a tile in hand the click places it. Otherwise, if marking is on, the click selects
        ' a listed tile near it.
        If Not Mausinhalt < 0 Then
            ' Removing the preview and the marker first makes the new polygon the last child,
            ' which the magnet step below needs when it replaces that child.
            Zei.Children.Remove(Schwebekachel)                   'Schwebekachel in der Mitte ausschalten
            If Zei.Children.Contains(Markierung) Then            ' Markierung ausschalten
                Zei.Children.Remove(Markierung)
            End If
            '-----------------------------------
            '  Kachel im KachelArray anlegen
            '-----------------------------------
            Dim HKachel As New Kachel
            ' Kachel is a structure, so the list stores a copy of HKachel; the magnet step must
            ' write the moved value back into the list.
            HKachel.lage = Mausinhalt
            HKachel.xMitte = xLPosi
            HKachel.yMitte = yLPosi
            KachelListe.Add(HKachel)                             'Kachel neu hinzufügen
            Me.KachelZeichnen(Mausinhalt, xLPosi, yLPosi, Zei)   'Kachel auf der Leinwand einzeichnen
            ' Placing empties the hand. To lay another tile of the same lage, the user picks it
            ' again from a palette.
            Mausinhalt = -1
            InfoTextBox.Content = $"KachelListe({KachelListe.Count - 1}) eingefügt."

            ' The magnet moves the new tile by translation only. It takes the vertex of the marked
            ' tile closest to the new tile's centre as the target. It then takes the vertex of the
            ' new tile closest to that target and shifts the whole tile so these two vertices
            ' coincide.
            If ToggleButtonMagnet.IsChecked Then
                '=======================================================================
                '    Kachelpaar magnetisch äußerst nahe aneinanderschieben
                '=======================================================================

                'Ecken der markierten Kachel
                Dim MKachel As Kachel = KachelListe(iMarkierung)
                Dim MLage As Integer = MKachel.lage
                Dim MxMitte As Double = MKachel.xMitte
                Dim MyMitte As Double = MKachel.yMitte

                'Daten der hinzugefügten Kachel
                Dim HLage As Integer = HKachel.lage
                Dim HxMitte As Double = HKachel.xMitte
                Dim HyMitte As Double = HKachel.yMitte

                ' Both outlines become absolute vertex arrays of 13 entries (indices 0 to 12), one
                ' per koor pair, in pattern units.
                Dim MEckenX(12) As Double
                Dim MEckenY(12) As Double
                For mx As Integer = 0 To 12
                    MEckenX(mx) = MxMitte + koor(MLage)(mx * 2)
                    MEckenY(mx) = MyMitte + koor(MLage)(mx * 2 + 1)
                Next

                'Ecken der hinzugefügten Kachel
                Dim HEckenX(12) As Double
                Dim HEckenY(12) As Double
                For hx As Integer = 0 To 12
                    HEckenX(hx) = HxMitte + koor(HLage)(hx * 2)
                    HEckenY(hx) = HyMitte + koor(HLage)(hx * 2 + 1)
                Next

                '---------------------------
                'Ecke der markierten Kachel, die der Mitte der neuen Kachel am nächsten liegt
                Dim I As Integer = 0
                ' Squared distances are compared, so no square root is needed. Only a strictly
                ' smaller value replaces the minimum, so on a tie the lower vertex index wins.
                Dim Minimum As Double = (MEckenX(0) - HxMitte) * (MEckenX(0) - HxMitte) +
                                        (MEckenY(0) - HyMitte) * (MEckenY(0) - HyMitte)
                Dim Wert As Double
                For k As Integer = 1 To 12
                    Wert = (MEckenX(k) - HxMitte) * (MEckenX(k) - HxMitte) +
                           (MEckenY(k) - HyMitte) * (MEckenY(k) - HyMitte)
                    If Minimum > Wert Then      'Kleinster Abstand
                        Minimum = Wert
                        I = k
                    End If
                Next
                Dim ZielX As Double = MEckenX(I)
                Dim ZielY As Double = MEckenY(I)

                'Ecke der neuen Kachel, die dieser Zielecke am nächsten liegt
                Dim J As Integer = 0
                Minimum = (HEckenX(0) - ZielX) * (HEckenX(0) - ZielX) + (HEckenY(0) - ZielY) * (HEckenY(0) - ZielY)
                ' The search starts again at 0; vertex 0 only recomputes the seed value and
                ' changes nothing.
                For k As Integer = 0 To 12
                    Dim Abstand As Double = (HEckenX(k) - ZielX) * (HEckenX(k) - ZielX) + (HEckenY(k) - ZielY) * (HEckenY(k) - ZielY)
                    If Minimum > Abstand Then
                        Minimum = Abstand
                        J = k
                    End If
                Next
                Dim Startx As Double = HEckenX(J)
                Dim Starty As Double = HEckenY(J)

                'Delta x,y-Werte als Verschiebung
                Dim Deltax As Double = Startx - ZielX
                Dim Deltay As Double = Starty - ZielY

                'Hinzugefügte Kachel magnetisch und anliegend an die markierte Kachel ausrichten
                HKachel.xMitte = HxMitte - Deltax
                HKachel.yMitte = HyMitte - Deltay

                'Überschreiben der hinzugefügten Kachel in der Kachelliste
                KachelListe(KachelListe.Count - 1) = HKachel

                'Kachel auf der Leinwand neu einzeichnen
                Zei.Children.RemoveAt(Zei.Children.Count - 1)
                KachelZeichnen(HLage, HKachel.xMitte, HKachel.yMitte, Zei)

                '========================================================================
            End If
            ' With marking on, the tile just placed becomes the marked one, so the next tile snaps
            ' to it. The marker is added after the polygon so it is drawn on top.
            If ToggleButtonMarkierung.IsChecked Then
                iMarkierung = KachelListe.Count - 1
                Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                Markierung.Data = Kreismarke
                Markierung.RenderTransform = Transformer
                Zei.Children.Add(Markierung)
            End If
        Else
            If ToggleButtonMarkierung.IsChecked Then
                ' Each squared distance from a tile centre to the click is compared with a², which
                ' gives a radius of a = 20 pattern units. The first tile in list order inside that
                ' radius is marked, not necessarily the closest one.
                Dim Quadrat As Double = a * a
                For i As Integer = 0 To KachelListe.Count - 1
                    Dim Vektor As Vector = New Point(KachelListe(i).xMitte, KachelListe(i).yMitte) - LPosi
                    Dim LSquare As Double = Vektor.LengthSquared 'Quadrat des Abstandes zur markierten Kachel ermitteln
                    If LSquare < Quadrat Then
                        Zei.Children.Remove(Markierung)
                        iMarkierung = i
                        Kreismarke.Center = New Point(KachelListe(i).xMitte, KachelListe(i).yMitte)
                        Markierung.Data = Kreismarke
                        Markierung.RenderTransform = Transformer
                        Zei.Children.Add(Markierung)
                        InfoTextBox.Content = $"KachelListe({i}) markiert."
                        Exit For
                    End If
                Next
            End If
        End If
        ' The click is shown in pattern coordinates. DP always uses a decimal point, and "F" gives
        ' two decimals, the default of a new NumberFormatInfo.
        KoordinatenTextBox.Content = String.Format("X={0}  Y={1}", LPosi.X.ToString("F", DP), LPosi.Y.ToString("F", DP))
    End Sub

    Private Sub Zei_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Zei.MouseLeftButtonUp
        ' Releasing the left button during a zoom-box drag removes the box without zooming and
        ' ends the gesture.
        If Maus = Aktion.ZoomFenster Then
            '================================================
            'Ende Zoom-Fenster
            '================================================
            Zei.Children.Remove(Auswahlrahmen)
            Zei.Cursor = Cursors.Arrow
            Maus = Aktion.Keine
            '================================================
        End If
    End Sub

    Private Sub Zei_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Zei.MouseRightButtonDown
        ' A gesture starts only when none is running. Any modifier key, not only Ctrl, chooses the
        ' zoom box; without one the right drag pans. The press point is kept in canvas pixels for
        ' both gestures.
        If Maus = Aktion.Keine Then
            '---------------------------------------------------------
            'Pan (Verschieben) des Bildschirmbereiches in der Leinwand
            'mittels Klick rechte Maustaste
            'Zoom-Fenster (Heranzoomen des ausgewählten Bereiches) 
            '             mittels Klick rechte Maustaste + Strg
            '---------------------------------------------------------
            Me.KlickpunktRe = e.GetPosition(Zei)
            If Keyboard.Modifiers = ModifierKeys.None Then
                '================================================
                'Anfang Pan
                '================================================
                Maus = Aktion.Pan
                ' Pan records the offset at press time. Zei_MouseMove adds the total mouse
                ' displacement to these stored values, not to the current offset, so a drag does
                ' not accumulate.
                TransKlickX = Transformer.Matrix.OffsetX
                TransKlickY = Transformer.Matrix.OffsetY
                '================================================
            Else
                '================================================
                'Anfang Zoom-Fenster
                '================================================
                Maus = Aktion.ZoomFenster
                Zei.Cursor = Cursors.Cross
                'Sichtbares Auswahlrechteck ausfüllen
                Auswahlrahmen.Width = 1
                Auswahlrahmen.Height = 1
                Canvas.SetLeft(Auswahlrahmen, KlickpunktRe.X)
                Canvas.SetTop(Auswahlrahmen, KlickpunktRe.Y)
                Zei.Children.Add(Auswahlrahmen)
                '================================================
            End If
        End If
    End Sub

    Private Sub Zei_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Zei.MouseRightButtonUp
        If Maus = Aktion.ZoomFenster Then
            '================================================
            'Ende Zoom-Fenster
            '================================================
            '-------------------------------------------------------------
            '  Beschreibung des Algorithmus für das Zoom-Fenster
            '
            '  - Erster Klick mit rechter Maustaste erfasst einen Eckpunkt
            '    des Auswahlrechtecks.
            '  - Beide Eckpunkte werden mit der inversen Transformations-
            '    matrix in Bildkoordinaten zurückgerechnet.
            '  - Aus dem Auswahlrechteck werden Zoomfaktor und Verschiebung
            '    der neuen Transformationsmatrix berechnet.
            '-------------------------------------------------------------
            Dim PunktLi, PunktRe As Point

            'Matrix für rücktransformierten Punkt berechnen
            Dim TransformMatrix As Matrix = Transformer.Matrix
            ' Both corners are mapped to pattern units before fitting, so the new matrix is
            ' computed from scratch rather than relative to the old one.
            TransformMatrix.Invert()

            'Rücktransformierten Point für Einordnung in das Muster berechnen
            PunktLi = Point.Multiply(e.GetPosition(Zei), TransformMatrix)
            PunktRe = Point.Multiply(Me.KlickpunktRe, TransformMatrix)
            Dim xLi As Double = Math.Min(PunktLi.X, PunktRe.X)
            Dim xRe As Double = Math.Max(PunktLi.X, PunktRe.X)
            ' Because y grows downward, yOb takes the smaller y, the upper edge of the box, and
            ' yUn the larger.
            Dim yOb As Double = Math.Min(PunktLi.Y, PunktRe.Y)
            Dim yUn As Double = Math.Max(PunktLi.Y, PunktRe.Y)

            'Sichtbares Auswahlrechteck größer als Punkt ?
            If (New Point(xLi, yOb) - New Point(xRe, yUn)).Length > 10 Then
                Dim XVerh As Double = Zei.ActualWidth / (xRe - xLi)
                Dim yVerh As Double = Zei.ActualHeight / (yUn - yOb)
                Dim ZoomFaktor, Offset_X, Offset_y As Double
                If XVerh >= yVerh Then
                    ZoomFaktor = yVerh
                    Offset_y = -ZoomFaktor * yOb
                    Offset_X = (Zei.ActualWidth - ZoomFaktor * (xLi + xRe)) / 2
                Else
                    ZoomFaktor = XVerh
                    Offset_X = -ZoomFaktor * xLi
                    Offset_y = (Zei.ActualHeight - ZoomFaktor * (yOb + yUn)) / 2
                End If
                '----------------------------------------
                '   Zoom-Fenster ausführen
                '----------------------------------------
                Transformer.Matrix = New Matrix(ZoomFaktor, 0, 0, ZoomFaktor, Offset_X, Offset_y)
            End If
            Zei.Children.Remove(Auswahlrahmen)
            Zei.Cursor = Cursors.Arrow
        End If
        ' Any right-button release returns to Keine, which also ends a pan.
        Maus = Aktion.Keine
        '================================================
    End Sub

    Private Sub Zei_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Zei.MouseMove
        Dim MPosi As Point = e.GetPosition(Zei)
        Dim xMPosi As Double = MPosi.X
        Dim yMPosi As Double = MPosi.Y
        ' DeltaP is the displacement from the right-button press point in canvas pixels; it is
        ' used only while a gesture runs.
        Dim DeltaP As Point = CType(MPosi - Me.KlickpunktRe, Point)

        Select Case Maus
            Case Aktion.Pan     'Verschieben des Bildschirmbereiches in der Leinwand
                '=================================================
                Dim xKlick, yKlick, ZoomFaktor As Double
                ' Example: offset (40, 10) at the press and a mouse move of (25, −5) give offset
                ' (65, 5). M11 is copied into both M11 and M22, so scaling stays uniform and
                ' rotation stays zero.
                xKlick = Me.TransKlickX + DeltaP.X
                yKlick = Me.TransKlickY + DeltaP.Y
                ZoomFaktor = Transformer.Matrix.M11
                Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor,
                                                      .OffsetX = xKlick, .OffsetY = yKlick}
                '=================================================

            Case Aktion.ZoomFenster
                '=================================================
                'Anfang Zoom-Fenster
                Auswahlrahmen.Width = Math.Max(Math.Abs(DeltaP.X), 1)     'Breite unendlich klein !
                Auswahlrahmen.Height = Math.Max(Math.Abs(DeltaP.Y), 1)    'Höhe unendlich klein !
                Canvas.SetLeft(Auswahlrahmen, Math.Min(xMPosi, KlickpunktRe.X))
                Canvas.SetTop(Auswahlrahmen, Math.Min(yMPosi, KlickpunktRe.Y))
                '=================================================

        End Select

        'Sollte eine transformierte Kachel sein,
        'dann zurück rechnen zur unverzerrten Kachel

        If Not Mausinhalt < 0 Then
            ' Transformationsmatrix ermitteln
            Dim TransformMatrix As Matrix = Transformer.Matrix
            TransformMatrix.Invert()

            ' Punkt transformieren
            Dim FormPosi As Point = Point.Multiply(MPosi, TransformMatrix)
            Dim xFormPosi As Double = FormPosi.X
            Dim yFormPosi As Double = FormPosi.Y
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xFormPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yFormPosi
                PKachel.Add(Ipunkt)
            Next
            Schwebekachel.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            Schwebekachel.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
            Schwebekachel.RenderTransform = Transformer
        End If

    End Sub

    Private Sub Zei_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Zei.SizeChanged
        Dim AltesAusmass, NeuesAusmass As Size
        Dim ZoomFaktor, xMove, yMove As Double

        AltesAusmass = e.PreviousSize
        NeuesAusmass = e.NewSize

        '-- Leinwandgröße hat sich verändert
        If Zei.IsLoaded Then 'Nur nötig wenn die Größe durch das Fenster geändert wurde
            ' When the canvas grows or shrinks, half the change is added to the offset so the
            ' pattern stays centred. Example: a width change from 800 to 1000 adds 100 to OffsetX.
            ' Size changes before the canvas is loaded are ignored, so the start matrix stays as
            ' set.
            ZoomFaktor = Transformer.Matrix.M11
            xMove = Transformer.Matrix.OffsetX 'Zentrierten verschieben
            yMove = Transformer.Matrix.OffsetY 'Zentrierten verschieben
            If e.WidthChanged Then xMove = xMove + (NeuesAusmass.Width - AltesAusmass.Width) / 2
            If e.HeightChanged Then yMove = yMove + (NeuesAusmass.Height - AltesAusmass.Height) / 2
            Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor, .OffsetX = xMove, .OffsetY = yMove}
        End If
    End Sub

    Private Sub Zei_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles Zei.MouseWheel
        Dim MPosi As Point
        Dim xVerschieb, xMove, yMove, Vergrößerung, ZoomFaktor As Double
        ' Wheel zoom runs only when no right-button gesture is active. Each event multiplies the
        ' zoom by 1.2 or 0.8 depending only on the sign of Delta, not its size.
        If Maus = Aktion.Keine Then
            '===============================================
            'Anfang Zoom durch Mausrad
            '===============================================
            MPosi = e.GetPosition(Zei)
            If e.Delta > 0 Then         'Zoom größer das gesamte Bild
                Vergrößerung = 1.2
                xVerschieb = -0.2
            Else                        'Zoom kleiner das gesamte Bild
                Vergrößerung = 0.8
                xVerschieb = 0.2
            End If
            ZoomFaktor = Transformer.Matrix.M11
            xMove = Transformer.Matrix.OffsetX
            yMove = Transformer.Matrix.OffsetY
            ZoomFaktor *= Vergrößerung
            xMove *= Vergrößerung
            yMove *= Vergrößerung
            ' Zoom about the cursor: new offset = offset · Vergrößerung + P · (1 − Vergrößerung),
            ' where xVerschieb holds 1 − Vergrößerung (−0.2 or 0.2). The pattern point under the cursor stays in place. Example:
            ' offset 0, zoom 1, cursor x = 100, wheel up: the offset becomes −20, and pattern x =
            ' 100 shows at 100 · 1.2 − 20 = 100.
            xMove += MPosi.X * xVerschieb
            yMove += MPosi.Y * xVerschieb

            Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor,
                                                  .OffsetX = xMove, .OffsetY = yMove}
            '====================================================
            'Ende Zoom mit Mausrad
            '===================================================
        End If
    End Sub

    Private Sub Zei_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Zei.MouseEnter
        '-----------------------------------------------------------------
        'Im Bild bewegen, während die Maus gedrückt wird, und die
        'Leinwand verlassen und wieder betreten.
        '----------------------------------------------------------------
        If Not Mausinhalt < 0 Then
            ' A child can be added only once, so the preview is added only if it is missing.
            ' Together with Zei_MouseLeave, this keeps a tile in hand visible only while the mouse
            ' is over Zei.
            If Not Zei.Children.Contains(Schwebekachel) Then
                Zei.Children.Add(Schwebekachel)
            End If
        End If
    End Sub

    Private Sub Zei_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Zei.MouseLeave
        '----------------------------------------------------------------
        'Im Bild bewegen, während die Maus gedrückt wird, und die
        'Leinwand verlassen. Für Pan und Schieben müssen Windows und/oder
        'Maus/Cursor abgestellt werden.
        '----------------------------------------------------------------
        If Maus = Aktion.ZoomFenster Then
            Zei.Children.Remove(Auswahlrahmen)
            Zei.Cursor = Cursors.Arrow
        End If
        Maus = Aktion.Keine

        If Zei.Children.Contains(Schwebekachel) Then
            Zei.Children.Remove(Schwebekachel)
        End If
    End Sub

    '-----------------------------------------------
    ' Ereignisbehandlung für die linke Leinwand
    Private Sub ZeiLinks_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ZeiLinks.MouseUp

        '================================================
        'Anfang Kachel auf Kacheln bewegen
        '================================================
        Dim LPosi As Point = e.GetPosition(ZeiLinks)          'Mausposition

        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        Dim YMitt As Double = ZeiLinks.ActualHeight / 2
        ' yTest shifts the click so that the top of row 0 (30 above its centre at middle − 330)
        ' becomes 0, which gives twelve 60-pixel bands up to 720. MouseUp fires for any mouse
        ' button.
        Dim yTest As Double = LPosi.Y - YMitt + 360   'ist der Wert von 0 < y-Wert < 720 ?

        ' A click above or below the rows empties the hand, so a picked tile can be dropped by
        ' clicking the palette margin.
        If (yTest < 0) Or (yTest >= 720) Then   'Maus außerhalb des Bereiches der 12 Kachelpalettenpositionen
            Mausinhalt = -1
            If Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                Me.ZeiLinks.Children.Remove(SchwebekachelLi)
            End If
        Else
            If Not Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                Me.ZeiLinks.Children.Add(SchwebekachelLi)
            End If
            ' Int then integer division by 60 gives the row. Any x beyond 68, halfway between the
            ' column centres 35 and 101, selects the second column and adds 12. Example: a click
            ' at x 100, 5 pixels below the middle, gives yTest 365, row 6 and Mausinhalt 18.
            Mausinhalt = Int(yTest) \ 60
            If xLPosi > 68 Then
                Mausinhalt += 12
            End If
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            ' The preview is drawn straight away at the click, in palette pixels, because palettes
            ' have no transform.
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            'Kachelvieleck mit Koordinaten
            SchwebekachelLi.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelLi.Points = PKachel

        End If
    End Sub

    Private Sub ZeiLinks_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiLinks.MouseMove
        Dim LPosi As Point = e.GetPosition(ZeiLinks)
        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        ' While a tile is in hand, the palette preview follows the mouse. This also runs after the
        ' tile was picked on another palette, once the mouse enters this one.
        If Not Mausinhalt < 0 Then
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            SchwebekachelLi.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelLi.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
        End If

    End Sub

    Private Sub ZeiLinks_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiLinks.MouseEnter
        '-----------------------------------------------------------------
        'Im Bild bewegen, während die Maus gedrückt wird, und die
        'Leinwand verlassen und wieder betreten.
        '-----------------------------------------------------------------
        If Not Mausinhalt < 0 Then
            ' The preview is shown again on entry only while a tile is in hand, and only if it is
            ' not already a child.
            If Not Me.ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
                Me.ZeiLinks.Children.Add(SchwebekachelLi)
            End If
        End If
    End Sub

    Private Sub ZeiLinks_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiLinks.MouseLeave
        '----------------------------------------------------------------
        'Das Mausereignis wird aufgerufen, wenn die Maus den Rand des
        'UI-Elements verlässt.
        '----------------------------------------------------------------
        If ZeiLinks.Children.Contains(SchwebekachelLi) = True Then
            ZeiLinks.Children.Remove(SchwebekachelLi)
        End If
    End Sub

    '-----------------------------------------------
    ' Ereignisbehandlung für die rechte Leinwand
    Private Sub ZeiRechts_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ZeiRechts.MouseUp

        Dim LPosi As Point = e.GetPosition(ZeiRechts)          'Mausposition

        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        Dim YMitt As Double = ZeiRechts.ActualHeight / 2
        ' Same mapping as ZeiLinks_MouseUp, because KachelpalettenNeuZeichnen draws the right
        ' palette with identical offsets.
        Dim yTest As Double = LPosi.Y - YMitt + 360   'ist der Wert von 0 < y-Wert < 720 ?

        If (yTest < 0) Or (yTest >= 720) Then   'Maus außerhalb des Bereiches der 12 Kachelpalettenpositionen
            Mausinhalt = -1
            If Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                Me.ZeiRechts.Children.Remove(SchwebekachelRe)
            End If
        Else
            If Not Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                Me.ZeiRechts.Children.Add(SchwebekachelRe)
            End If
            ' Example: a click at x 40, 100 pixels above the middle, gives yTest 260 and row 4. x
            ' is not beyond 68, so Mausinhalt is 4.
            Mausinhalt = Int(yTest) \ 60
            If xLPosi > 68 Then
                Mausinhalt += 12
            End If
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            'Kachelvieleck mit Koordinaten
            SchwebekachelRe.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelRe.Points = PKachel
        End If

    End Sub

    Private Sub ZeiRechts_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiRechts.MouseMove
        Dim LPosi As Point = e.GetPosition(ZeiRechts)
        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        ' Follows the mouse exactly as ZeiLinks_MouseMove does, using the right palette's own
        ' preview polygon.
        If Not Mausinhalt < 0 Then
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            SchwebekachelRe.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelRe.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
        End If
    End Sub

    Private Sub ZeiRechts_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiRechts.MouseEnter
        '-----------------------------------------------------------------
        'Im Bild bewegen, während die Maus gedrückt wird, und die
        'Leinwand verlassen und wieder betreten.
        '-----------------------------------------------------------------
        If Not Mausinhalt < 0 Then
            ' The same re-entry rule as on the left palette.
            If Not Me.ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
                Me.ZeiRechts.Children.Add(SchwebekachelRe)
            End If
        End If
    End Sub

    Private Sub ZeiRechts_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiRechts.MouseLeave
        '----------------------------------------------------------------
        'Das Mausereignis wird aufgerufen, wenn die Maus den Rand des
        'UI-Elements verlässt.
        '----------------------------------------------------------------
        If ZeiRechts.Children.Contains(SchwebekachelRe) = True Then
            ZeiRechts.Children.Remove(SchwebekachelRe)
        End If
    End Sub

    '-----------------------------------------------
    ' Ereignisbehandlung für die obere Leinwand
    Private Sub ZeiOben_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ZeiOben.MouseUp

        Dim LPosi As Point = e.GetPosition(ZeiOben)          'Mausposition

        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        Dim XMitt As Double = ZeiOben.ActualWidth / 2
        ' Left of the middle, xTest puts the left edge of the band for lage 0 (centre at middle −
        ' 700) at 0, and integer division by 60 gives the column. A click left of that band
        ' empties the hand.
        If xLPosi < XMitt Then
            Dim xTest As Double = xLPosi - XMitt + 730
            If xTest < 0 Then
                Mausinhalt = -1
            Else
                Mausinhalt = xTest \ 60
            End If
        Else
            ' Right of the middle, subtracting 10 makes the band for lage 12 (centre at middle +
            ' 40) start at 0, and 12 is added to the column. A result above 23 empties the hand.
            ' Example: x = middle + 100 gives |90| \ 60 = 1, so lage 13.
            Mausinhalt = Math.Abs((xLPosi - XMitt) - 10) \ 60 + 12
            If Mausinhalt > 23 Then
                Mausinhalt = -1
            End If
        End If

        ' A negative Mausinhalt hides the preview. Otherwise the preview is shown at the click
        ' with the chosen lage's outline and colour.
        If Mausinhalt < 0 Then
            If ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                ZeiOben.Children.Remove(SchwebekachelOb)
            End If
        Else
            If Not ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                ZeiOben.Children.Add(SchwebekachelOb)
            End If
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            SchwebekachelOb.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelOb.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
        End If


    End Sub

    Private Sub ZeiOben_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiOben.MouseMove
        Dim LPosi As Point = e.GetPosition(ZeiOben)
        Dim xLPosi As Double = LPosi.X
        Dim yLPosi As Double = LPosi.Y

        ' Follows the mouse in top-palette pixels while a tile is in hand.
        If Not Mausinhalt < 0 Then
            Dim PKachel As New PointCollection
            Dim Ipunkt As Point
            For i As Integer = 0 To 24 Step 2
                Ipunkt.X = koor(Mausinhalt)(i) + xLPosi
                Ipunkt.Y = koor(Mausinhalt)(i + 1) + yLPosi
                PKachel.Add(Ipunkt)
            Next
            SchwebekachelOb.Fill = New SolidColorBrush(Füllfarbfeld(Mausinhalt))
            SchwebekachelOb.Points = PKachel  '--- Punkte den Kachel-Dreiecken zuweisen
        End If
    End Sub

    Private Sub ZeiOben_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiOben.MouseEnter
        '-----------------------------------------------------------------
        'Im Bild bewegen, während die Maus gedrückt wird, und die
        'Leinwand verlassen und wieder betreten.
        '-----------------------------------------------------------------
        If Not Mausinhalt < 0 Then
            ' The same re-entry rule as on the side palettes.
            If Not Me.ZeiOben.Children.Contains(SchwebekachelOb) = True Then
                Me.ZeiOben.Children.Add(SchwebekachelOb)
            End If
        End If
    End Sub

    Private Sub ZeiOben_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ZeiOben.MouseLeave
        '----------------------------------------------------------------
        'Das Mausereignis wird aufgerufen, wenn die Maus den Rand des
        'UI-Elements verlässt.
        '----------------------------------------------------------------
        If ZeiOben.Children.Contains(SchwebekachelOb) = True Then
            ZeiOben.Children.Remove(SchwebekachelOb)
        End If
    End Sub

    '-----------------------------------------------
    ' Markierung ein-, ausschalten
    Private Sub MarkierungEinAus(sender As Object, e As RoutedEventArgs)
        ' Marking needs a tile to point at, so with an empty list the toggle is unchecked again.
        ' Switching on centres the marker circle on KachelListe(iMarkierung) and gives it
        ' Transformer, so it pans and zooms with the pattern. Switching off also turns the magnet
        ' off, because the magnet snaps to the marked tile.
        If KachelListe.Count > 0 Then             ' Mindestens eine Kachel muss vorhanden sein
            If ToggleButtonMarkierung.IsChecked Then
                Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                Markierung.Data = Kreismarke

                'Daten der transformierten Markierung
                Markierung.RenderTransform = Transformer 'Leinwandtransform durchführen oder gleich setzen
                Zei.Children.Add(Markierung)
                InfoTextBox.Content = "Markierung eingeschaltet."
            Else
                Zei.Children.Remove(Markierung)
                InfoTextBox.Content = "Markierung und Magnet ausgeschaltet."
                ToggleButtonMagnet.IsChecked = False
            End If
        Else
            ToggleButtonMarkierung.IsChecked = False
            InfoTextBox.Content = "Keine Kacheln zum Markieren vohhanden."
        End If
    End Sub

    Private Sub MagnetEinAus(sender As Object, e As RoutedEventArgs)
        ' The magnet works relative to the marked tile, so switching it on also switches marking
        ' on and shows the marker when it was off. With no tiles only a message is shown.
        If KachelListe.Count > 0 Then             ' Mindestens eine Kachel muss vorhanden sein
            If ToggleButtonMagnet.IsChecked Then
                If ToggleButtonMarkierung.IsChecked = True Then
                    InfoTextBox.Content = "Magnet eingeschaltet."
                Else
                    ToggleButtonMarkierung.IsChecked = True
                    Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                    Markierung.Data = Kreismarke
                    Markierung.RenderTransform = Transformer
                    Zei.Children.Add(Markierung)
                    InfoTextBox.Content = "Magnet eingeschaltet + Markierung eingeschaltet."
                End If
            Else
                InfoTextBox.Content = "Magnet ausgeschaltet."
            End If
        Else
            InfoTextBox.Content = "Keine Kacheln vorhanden."
        End If
    End Sub

    '-----------------------------------------------
    ' Kacheln löschen
    Private Sub ButtonLöschen_Klick(sender As Object, e As RoutedEventArgs)
        '================================================
        'Anfang Löschen der Kachel
        '================================================
        If Not Mausinhalt < 0 Then   ' Schwebekachel verwerfen
            ' Deleting acts in order of priority. First it drops a tile in hand, without touching
            ' the list. Else it deletes the marked tile when marking is on. Else it offers to
            ' clear everything.
            Mausinhalt = -1
            Zei.Children.Remove(Schwebekachel)
        Else
            If ToggleButtonMarkierung.IsChecked Then      ' Markierung ist eingeschaltet
                If KachelListe.Count > 0 Then             ' Mindestens eine Kachel muss vorhanden sein
                    ' List and canvas are trimmed at the same index, which is valid because child
                    ' n of Zei draws KachelListe(n). The marker is a later child and is removed by
                    ' reference.
                    KachelListe.RemoveAt(iMarkierung)
                    Zei.Children.RemoveAt(iMarkierung)    'Kachel löschen
                    Zei.Children.Remove(Markierung)       'Markierung löschen

                    ' The marker keeps its list position, or moves to the new last tile. Example:
                    ' with five tiles, deleting index 4 leaves four, so iMarkierung becomes 3.
                    ' Max(…, 0) covers an emptied list, where Count − 1 is −1.
                    iMarkierung = Math.Min(iMarkierung, KachelListe.Count - 1)      'Index zurücksetzen
                    iMarkierung = Math.Max(iMarkierung, 0)

                    If KachelListe.Count > 0 Then
                        Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                        Markierung.Data = Kreismarke
                        Markierung.RenderTransform = Transformer
                        Zei.Children.Add(Markierung)      'Markierung wieder neu anlegen, sofern noch eine Kachel vorhanden ist
                    Else
                        ' With the last tile gone there is nothing to mark, so marking and magnet
                        ' are switched off.
                        Beep()
                        ToggleButtonMarkierung.IsChecked = False
                        ToggleButtonMagnet.IsChecked = False
                    End If
                End If
            Else
                Dim r As MessageBoxResult = MessageBox.Show("Möchten Sie alles löschen?", "Alles löschen?",
                                                            MessageBoxButton.YesNo, MessageBoxImage.Question)
                If r = MessageBoxResult.Yes Then
                    ' After confirmation, canvas and list are emptied together; pan and zoom are
                    ' kept.
                    Zei.Children.Clear()         'Kachel-Elemente löschen
                    KachelListe.Clear()          'Kachelliste löschen
                    iMarkierung = 0              'Index zurücksetzen
                    ToggleButtonMarkierung.IsChecked = False
                    ToggleButtonMagnet.IsChecked = False
                End If
            End If

        End If
    End Sub

    '-----------------------------------------------
    ' Schwebekachel drehen
    Private Sub Drehen_hoch(sender As Object, e As RoutedEventArgs)
        If Not Mausinhalt < 0 Then
            ' Same backward wrap within a group of twelve as NumPad8 in
            ' Hauptfenster_PreviewKeyDown. Only Mausinhalt changes here; the preview takes the new
            ' lage on the next mouse move.
            Mausinhalt -= 1
            If Mausinhalt = 11 Then
                Mausinhalt = 23
            End If
            If Mausinhalt = -1 Then
                Mausinhalt = 11
            End If

        End If
    End Sub

    Private Sub Drehen_runter(sender As Object, e As RoutedEventArgs)
        If Not Mausinhalt < 0 Then
            ' Same forward wrap as NumPad2: 12 becomes 0 and 24 becomes 12.
            Mausinhalt += 1
            If Mausinhalt = 12 Then
                Mausinhalt = 0
            End If
            If Mausinhalt = 24 Then
                Mausinhalt = 12
            End If
        End If
    End Sub

    '-----------------------------------------------
    ' Markierung eine Kachel weiterschalten
    Private Sub Markierung_zurück(sender As Object, e As RoutedEventArgs)
        If ToggleButtonMarkierung.IsChecked Then
            ' The marker is removed and re-added so it is the last child and is drawn above the
            ' tiles. Stepping back from 0 wraps to the last tile.
            Zei.Children.Remove(Markierung)
            iMarkierung -= 1
            If iMarkierung = -1 Then
                iMarkierung = KachelListe.Count - 1
            End If
            Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
            Markierung.Data = Kreismarke
            Zei.Children.Add(Markierung)
        End If
    End Sub

    Private Sub Markierung_vor(sender As Object, e As RoutedEventArgs)
        If ToggleButtonMarkierung.IsChecked Then
            ' Stepping forward past the last tile wraps to 0. Markierung.Data is reassigned after
            ' Kreismarke.Center has changed.
            Zei.Children.Remove(Markierung)
            iMarkierung += 1
            If iMarkierung = KachelListe.Count Then
                iMarkierung = 0
            End If
            Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
            Markierung.Data = Kreismarke
            Zei.Children.Add(Markierung)
        End If
    End Sub

    '-----------------------------------------------
    ' Eine neue Datei anlegen
    Private Sub MnDateiNeu(sender As Object, e As Input.ExecutedRoutedEventArgs)
        '------------------------------------------
        Zei.Children.Clear()          'Kachel-Elemente löschen
        ' A new pattern clears list and canvas together and resets pan and zoom to the identity
        ' matrix. LwPfadDatei is left unchanged, so Speichern still targets the last file.
        KachelListe.Clear()           'Kachelliste löschen
        Transformer.Matrix = New Matrix With {.M11 = 1.0, .M12 = 0.0,     'Pan und Zoom zurücksetzen
                                              .M21 = 0.0, .M22 = 1.0,
                                              .OffsetX = 0.0, .OffsetY = 0.0}
        '-----------------------------------------------
        ToggleButtonMarkierung.IsChecked = False
        ToggleButtonMagnet.IsChecked = False
        iMarkierung = 0                                     'Index zurücksetzen
        Dim Info As New StringBuilder
        Info.AppendLine("Neues Kachelmuster erstellen")
        Info.AppendLine("----------------------------").AppendLine()
        Info.AppendLine("Aufnahme einer Kachel aus der Kachelpalette mittels Mausklick links")
        Info.AppendLine("und Ablegen der Kachel durch Mausklick links an der gewünschten Stelle")
        Info.AppendLine("im Arbeitsfeld. Nutzen Sie für das genaue Anlegen der Kacheln die ")
        Info.AppendLine("Magnetismus-Eigenschaft der markierten Kachel.")
        MessageBox.Show(Info.ToString(), "Neue Datei anlegen")
    End Sub

    '-----------------------------------------------
    ' Eine Datei laden
    Private Sub MnDateiÖffnen(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim Dateiwahl As New OpenFileDialog With {
            .Filter = "XML Dateien (*.xml)|*.xml|SVG Dateien (*.svg)|*.svg|Textdateien (*.txt)|*.txt|Alle Dateien (*.*)|*.*",
            .InitialDirectory = IO.Path.GetDirectoryName(Me.LwPfadDatei),
            .FileName = "Kacheln",
            .DefaultExt = "xml"}

        ' Cancelling the dialog leaves list, canvas and path unchanged.
        If Not Dateiwahl.ShowDialog() Then Exit Sub

        'XML-Datei laden und Kacheln übertragen 
        Try
            'Neue XML-Datei mit den Einstellungen laden
            Dim neu As String = Dateiwahl.FileName
            ' The chosen path becomes the save target and window title before reading starts, so
            ' both change even if reading fails.
            Me.LwPfadDatei = neu
            Me.Title = Me.LwPfadDatei
            Dim iKachelListe As Integer = 0

            '-----------------------------------
            'Kacheldaten einlesen          
            Dim lage As Integer
            Dim xKach, yKach As Double

            ' DTDs are skipped instead of processed, so SVG files written by MnAusgebenSVG, which
            ' carry a DOCTYPE, can be opened too. Their desc element holds the same KachelListe
            ' and kachel nodes.
            Dim setting As New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore}

            Using reader As Xml.XmlReader = Xml.XmlReader.Create(Me.LwPfadDatei, setting)
                ' The first loop moves to the first node named KachelListe and clears the current
                ' tiles only when such a node exists. A file without one reads no tiles, ends in
                ' the "no tiles" error and leaves the old list in place.
                While reader.Read()        'Zum nächsten Element springen
                    If reader.Name = "KachelListe" Then
                        KachelListe.Clear()
                        Exit While
                    End If
                End While

                While reader.Read()        'Zum nächsten Element springen
                    ' Every later node named kachel is read through its attributes, in any order.
                    ' Nodes with other names are passed over. A value that cannot be read throws
                    ' into the Catch below.
                    If reader.Name = "kachel" Then

                        While reader.MoveToNextAttribute()
                            'Attribute nacheinander abrufen
                            Select Case reader.Name
                                Case "lage"
                                    ' lage comes from the attribute text by implicit conversion.
                                    ' It must be 0 to 23 because it indexes koor and Füllfarbfeld;
                                    ' any other value is rejected before the tile is listed.
                                    lage = reader.Value
                                    If lage < 0 Or lage > 23 Then Throw New Exception($"Kachel {iKachelListe}: Die Lage muss zwischen 0 und 23 liegen!")
                                Case "xMitte"
                                    ' Coordinates are parsed with the invariant culture, the same
                                    ' culture the writers use, so a decimal point is expected.
                                    xKach = Double.Parse(reader.Value, CI)
                                Case "yMitte"
                                    yKach = Double.Parse(reader.Value, CI)
                            End Select
                        End While

                        KachelListe.Add(New Kachel With {.lage = lage, .xMitte = xKach, .yMitte = yKach})
                        iKachelListe += 1
                    End If
                End While
            End Using
            ' A file with no kachel elements is treated as an error.
            If iKachelListe = 0 Then
                Throw New Exception("Die KachelListe enthält keine Kacheln!")
            End If

            ' The children are rebuilt from the list so their order matches KachelListe. Indices
            ' from before the load no longer apply, so marking and magnet are switched off.
            KachellisteNeuZeichnen()
            ' After a successful load, the view is fitted to the whole pattern.
            MnZoomAlles(Nothing, Nothing)
            MessageBox.Show(String.Format("{0} Kacheln geladen!", iKachelListe), "Datei Öffnen")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Tiles read before the error stay in KachelListe, as in MnEinfügenCSV. The canvas is
            ' rebuilt from the list, so both agree again.
            KachellisteNeuZeichnen()
        End Try

    End Sub

    '-----------------------------------------------
    ' Änderungen in den Speicher (überschreiben) 
    Private Sub MnDateiSpeichern(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim frage As MessageBoxResult

        ' Asks before overwriting an existing file and asks for confirmation before creating a new
        ' one; refusing either question leaves the file untouched.
        If System.IO.File.Exists(LwPfadDatei) Then    'Existiert die Datei schon?
            frage = MessageBox.Show("Möchten Sie " & LwPfadDatei & " überschreiben ?", "Datei speichern",
                                    MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
            If frage = MessageBoxResult.No Then
                Exit Sub
            End If
        Else
            frage = MessageBox.Show(LwPfadDatei & " wird gespeichert.", "Datei speichern",
                                    MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
            If frage = MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If


        Me.InfoTextBox.Content = LwPfadDatei & " wird gespeichert."

        ' The changed flag is cleared before the write.
        Hauptfenster.DatenSindVerändert = False

        '-------------------------------------------------------------------
        'Neue XML-Datei mit den Einstellungen anlegen
        Dim setting As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = System.Text.Encoding.Unicode}
        ' fertige Einstellungen für Xml.XmlWriter festlegen
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(LwPfadDatei, setting)
            ' The document holds a root element with a title, a Bemerkungen block of comments and
            ' a KachelListe with one kachel element per list entry, in list order. Numbers use the
            ' invariant culture, so MnDateiÖffnen reads them back with CI.
            writer.WriteStartDocument()
            writer.WriteComment("© Computerclub Sytavan '90 e. V.")
            writer.WriteStartElement("Einsteinkacheln")
            '-----------------------------------------
            'Beschreibung und Kommentare zur Datei
            '-----------------------------------------
            writer.WriteAttributeString("Autor", "Jallevo Garbeza")
            writer.WriteElementString("title", "Einsteinkacheln")
            writer.WriteStartElement("Bemerkungen")
            writer.WriteComment("Die Kacheln sind mit lage, xMitte und yMitte definiert.")
            writer.WriteComment("Die Farben der Kacheln sind für jede Lage fest vorgegeben.")
            writer.WriteComment($"Es sind {KachelListe.Count} Kacheln vorhanden.")
            writer.WriteEndElement()
            writer.WriteStartElement("KachelListe")
            writer.WriteAttributeString("Variante", "01")
            '-----------------------------------------
            For i As Integer = 0 To KachelListe.Count - 1
                writer.WriteStartElement("kachel")
                ' lage is an Integer, so converting it to text needs no culture.
                writer.WriteAttributeString("lage", CType(KachelListe(i).lage, String))
                writer.WriteAttributeString("xMitte", KachelListe(i).xMitte.ToString(CI))
                writer.WriteAttributeString("yMitte", KachelListe(i).yMitte.ToString(CI))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Using

    End Sub

    '-----------------------------------------------
    ' Neue Datei speichern
    Private Sub MnDateiSpeichernUnter(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim dat As String = IO.Path.GetFileNameWithoutExtension(LwPfadDatei)
        Dim drt As String = IO.Path.GetDirectoryName(LwPfadDatei)
        ' A trailing backslash is added to the directory used as InitialDirectory. The default
        ' file name is the current file's name without its extension.
        If drt.Last <> "\" Then
            drt &= "\"
        End If
        Dim smf As New Microsoft.Win32.SaveFileDialog
        With smf
            .FileName = dat                                            ' Default-Dateiname
            .InitialDirectory = drt
            .Filter = "XML Dateien (*.xml)|*.xml|Alle Dateien (*.*)|*.*"
            .DefaultExt = "xml"                                  ' Erweiterung einfügen 
            .Title = "KachelListe in XML-Datei speichern"
        End With

        ' Writes the same layout as MnDateiSpeichern to the chosen file. LwPfadDatei and the title
        ' are not updated, so a later Speichern writes to the earlier path.
        If smf.ShowDialog() = True Then
            'Dialog OK - Datei speichern
            Dim neu As String = smf.FileName

            '-------------------------------------------------------------------
            'Neue XML-Datei mit den Einstellungen anlegen
            Dim setting As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = System.Text.Encoding.Unicode}
            ' fertige Einstellungen für Xml.XmlWriter festlegen
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(neu, setting)
                writer.WriteStartDocument()
                writer.WriteComment("© Computerclub Sytavan '90 e. V.")
                writer.WriteStartElement("Einsteinkacheln")
                '-----------------------------------------
                'Beschreibung und Kommentare zur Datei
                '-----------------------------------------
                writer.WriteAttributeString("Autor", "Jallevo Garbeza")
                writer.WriteElementString("title", "Einsteinkacheln")
                writer.WriteStartElement("Bemerkungen")
                writer.WriteComment("Die Kacheln sind mit lage, xMitte und yMitte definiert.")
                writer.WriteComment("Die Farben der Kacheln sind für jede Lage fest vorgegeben.")
                writer.WriteComment($"Es sind {KachelListe.Count} Kacheln vorhanden.")
                writer.WriteEndElement()
                writer.WriteStartElement("KachelListe")
                writer.WriteAttributeString("Variante", "01")
                '-----------------------------------------
                For i As Integer = 0 To KachelListe.Count - 1
                    writer.WriteStartElement("kachel")
                    writer.WriteAttributeString("lage", CType(KachelListe(i).lage, String))
                    writer.WriteAttributeString("xMitte", KachelListe(i).xMitte.ToString(CI))
                    writer.WriteAttributeString("yMitte", KachelListe(i).yMitte.ToString(CI))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()
            End Using

            '-------------------------------------------------------------------
            Me.InfoTextBox.Content = neu & " gespeichert."
            Hauptfenster.DatenSindVerändert = False

        End If
    End Sub

    '-----------------------------------------------
    ' Anwendung beenden
    Private Sub MnDateiBeenden(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Close runs the window's normal closing sequence.
        Me.Close()
    End Sub

    '-----------------------------------------------
    ' Einfügen
    Private Sub MnEinfügenKachel(sender As Object, e As RoutedEventArgs)
        Dim InputText As String
        Dim neueKachel As Kachel
        Dim Info As New StringBuilder
        Info.AppendLine("Eingabe der neuen Kachel im Format:")
        Info.AppendLine("Lage Leerzeichen xMitte Leerzeichen yMitte")
        Info.AppendLine("Beispiel: 8 125,5 220,5")
        InputText = InputBox(Info.ToString, "Eine Kachel einfügen")
        ' InputBox also returns an empty string on Cancel, so cancelling ends here.
        If InputText = "" Then
            Exit Sub
        Else
            Try
                ' A point is refused before parsing. The numbers are then read with the current
                ' culture, and the prompt's example uses a comma as decimal separator.
                If InStr(InputText, ".") > 0 Then
                    Throw New Exception("Dezimalpunkt ist nicht erlaubt. Verwenden Sie ein Komma als Dezimaltrennzeichen.")
                End If
                InputText = LTrim(InputText)
                Dim Ilen As Integer = Len(InputText)
                ' Example "8 125,5 220,5": the first space is at position 2, so Istr is "8 " (the
                ' trailing space is allowed) and the rest becomes "125,5 220,5". The second split
                ' gives xMitte from "125,5 " and yMitte from "220,5". Without a space Istr is
                ' empty, and the parse throws into the Catch.
                Dim Iplace As Integer = InStr(InputText, " ")

                Dim Istr As String = Strings.Left(InputText, Iplace)
                Dim ilage As Integer = Integer.Parse(Istr)
                InputText = Right(InputText, Ilen - Iplace)

                Ilen = Len(InputText)
                Iplace = InStr(InputText, " ")
                Istr = Strings.Left(InputText, Iplace)
                Dim xMitte As Double = Double.Parse(Istr)
                InputText = Right(InputText, Ilen - Iplace)

                Dim yMitte As Double = Double.Parse(InputText)
                neueKachel = New Kachel With {.lage = ilage, .xMitte = xMitte, .yMitte = yMitte}
                'Kachel auf der Leinwand einzeichnen
                KachelZeichnen(ilage, xMitte, yMitte, Zei)
                ' lage must be 0 to 23 because KachelZeichnen indexes koor and Füllfarbfeld with
                ' it. The tile is listed only after it was drawn, so a rejected input leaves list
                ' and canvas as they were.
                KachelListe.Add(neueKachel)
                ' A shown marker moves behind the new polygon, so the tile polygons stay the first
                ' children in list order, as deleting by index needs.
                If Zei.Children.Contains(Markierung) Then
                    Zei.Children.Remove(Markierung)
                    Zei.Children.Add(Markierung)
                End If
            Catch ex As Exception
                MessageBox.Show("Fehler in der Eingabe" & vbCrLf & InputText & vbCrLf & ex.Message, "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    '-----------------------------------------------
    ' Datei in die aktuelle Kachelliste einfügen
    Private Sub MnEinfügenXML(sender As Object, e As RoutedEventArgs)
        Dim dateiname As String
        Dim Dateiwahl As New OpenFileDialog With {
            .Filter = "XML Dateien (*.xml)|*.xml|SVG Dateien (*.svg)|*.svg|Textdateien (*.txt)|*.txt|Alle Dateien (*.*)|*.*",
            .InitialDirectory = IO.Path.GetDirectoryName(Me.LwPfadDatei),
            .FileName = "Kacheln",
            .DefaultExt = "xml"}

        ' Unlike MnDateiÖffnen, the current tiles are kept and the file's tiles are appended;
        ' LwPfadDatei and the title stay unchanged.
        If Not Dateiwahl.ShowDialog() Then Exit Sub

        'XML-Datei laden und Kacheln übertragen 
        Try
            'Neue XML-Datei mit den Einstellungen laden
            dateiname = Dateiwahl.FileName
            Dim iKachelListe As Integer = 0

            '-----------------------------------
            'Kacheldaten einlesen          
            Dim lage As Integer
            Dim xKach, yKach As Double

            Dim setting As New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore}

            Using reader As Xml.XmlReader = Xml.XmlReader.Create(dateiname, setting)
                ' This loop only moves to the KachelListe node and clears nothing.
                While reader.Read()        'Zum nächsten Element springen
                    If reader.Name = "KachelListe" Then
                        Exit While
                    End If
                End While

                While reader.Read()        'Zum nächsten Element springen
                    If reader.Name = "kachel" Then

                        While reader.MoveToNextAttribute()
                            'Attribute nacheinander abrufen
                            Select Case reader.Name
                                Case "lage"
                                    ' The same implicit conversion and 0 to 23 check as in
                                    ' MnDateiÖffnen guard the koor and Füllfarbfeld lookups.
                                    lage = reader.Value
                                    If lage < 0 Or lage > 23 Then Throw New Exception($"Kachel {iKachelListe}: Die Lage muss zwischen 0 und 23 liegen!")
                                Case "xMitte"
                                    xKach = Double.Parse(reader.Value, CI)
                                Case "yMitte"
                                    yKach = Double.Parse(reader.Value, CI)
                            End Select
                        End While

                        KachelListe.Add(New Kachel With {.lage = lage, .xMitte = xKach, .yMitte = yKach})
                        iKachelListe += 1
                    End If
                End While
            End Using
            If iKachelListe = 0 Then
                Throw New Exception("Die KachelListe enthält keine Kacheln!")
            End If

            ' Rebuilding redraws all tiles in list order and resets marking and magnet; then the
            ' view is fitted to the combined pattern.
            KachellisteNeuZeichnen()
            MnZoomAlles(Nothing, Nothing)
            MessageBox.Show(String.Format("{0} Kacheln eingefügt!", iKachelListe), "XML einfügen")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Tiles read before the error stay in KachelListe, as in MnEinfügenCSV. The canvas is
            ' rebuilt from the list, so both agree again.
            KachellisteNeuZeichnen()
        End Try

    End Sub


    '-----------------------------------------------
    ' CSV-Datei in die aktuelle Kachelliste einfügen
    Private Sub MnEinfügenCSV(sender As Object, e As RoutedEventArgs)
        Dim dateiname, zeil As String
        Dim Dateiwahl As New OpenFileDialog With {
            .Filter = "CSV Dateien (*.csv)|*.csv|Textdateien (*.txt)|*.txt|Alle Dateien (*.*)|*.*",
            .InitialDirectory = IO.Path.GetDirectoryName(Me.LwPfadDatei),
            .FileName = "Kacheln",
            .DefaultExt = "csv"}

        If Not Dateiwahl.ShowDialog() Then Exit Sub

        'CSV-Datei laden und Kacheln übertragen 
        Dim iZeile As Integer = 0
        Dim Fehler As Boolean = False
        Try
            dateiname = Dateiwahl.FileName
            Using sr As New StreamReader(dateiname)
                Do
                    zeil = sr.ReadLine       ' Zeile aus der Datei sr lesen
                    ' ReadLine returns Nothing at the end of the file, which ends the loop, so a
                    ' final line break adds no line. An empty line inside the file yields no
                    ' fields and stops the import with an error.
                    If IsNothing(zeil) Then
                        Exit Do
                    Else
                        'Zeile splitten
                        Dim stri() As String = Split(zeil, ",")
                        '-----------------------------------
                        'Daten filtern
                        Dim Aussch As Integer = -1
                        ' Empty fields are squeezed out in place, so "3,,12.5,40" still yields
                        ' three values. Aussch ends as the index of the last kept field, which is
                        ' 2 for exactly three.
                        For ist As Integer = 0 To stri.Length - 1
                            If stri(ist) <> "" Then
                                Aussch += 1
                                stri(Aussch) = stri(ist)
                            End If
                        Next

                        If Aussch <> 2 Then
                            Throw New Exception($"Zeile {iZeile}: Pro Zeile werden 3 durch Komma getrennte Argumente erwartet!")
                        End If

                        ' Declaring a structure gives a zeroed value, which the next lines fill.
                        Dim neueKachel As Kachel
                        ' Fields use the invariant culture, matching MnAusgebenCSV, so the comma
                        ' only ever separates fields.
                        neueKachel.lage = Integer.Parse(stri(0), CI)
                        ' lage is checked before the tile is added because it indexes koor and
                        ' Füllfarbfeld when drawn.
                        If neueKachel.lage < 0 Or neueKachel.lage > 23 Then Throw New Exception($"Zeile {iZeile}: Die Lage muss zwischen 0 und 23 liegen!")
                        neueKachel.xMitte = Double.Parse(stri(1), CI)
                        neueKachel.yMitte = Double.Parse(stri(2), CI)
                        KachelListe.Add(neueKachel)
                        iZeile += 1
                    End If
                Loop
            End Using

            ' A file without any line counts as an error.
            If iZeile = 0 Then
                Throw New Exception($"{dateiname} enthält keine Kacheln!")
            End If
        Catch ex As Exception
            Fehler = True
            MessageBox.Show(ex.Message, "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs after success and after an error; lines read before a failing one stay in
            ' KachelListe. Only a file read without error gets the success message.
            KachellisteNeuZeichnen()
            MnZoomAlles(Nothing, Nothing)
            If Not Fehler Then MessageBox.Show(String.Format("{0} Kacheln eingefügt!", iZeile), "CSV einfügen")
        End Try
    End Sub

    '-----------------------------------------------
    ' SVG-Datei speichern
    Private Sub MnAusgebenSVG(sender As Object, e As RoutedEventArgs)
        ' The bounds below start from the first tile, so an empty pattern is not exported.
        If KachelListe.Count = 0 Then
            MessageBox.Show("Es sind keine Kacheln vorhanden!", "SVG nicht ausgegeben")
            Exit Sub
        End If
        Dim dat As String = IO.Path.GetFileNameWithoutExtension(LwPfadDatei)
        Dim drt As String = IO.Path.GetDirectoryName(LwPfadDatei)
        If drt.Last <> "\" Then
            drt &= "\"
        End If
        Dim smf As New Microsoft.Win32.SaveFileDialog
        With smf
            .FileName = dat                                            'Default-Dateiname
            .InitialDirectory = drt
            .Filter = "SVG Dateien (*.svg)|*.svg|Alle Dateien (*.*)|*.*"
            .DefaultExt = "svg"                                  'Erweiterung einfügen 
            .Title = "KachelListe in SVG-Datei speichern"
        End With

        If smf.ShowDialog() = True Then
            '-------------------------------------------------------------------
            'Neue SVG-Datei mit den Einstellungen anlegen
            Dim neu As String = smf.FileName
            'Farbdefinitionen
            Dim ColDarkDark As String = $"rgb({SystemColors.ControlDarkDarkColor.R}, {SystemColors.ControlDarkDarkColor.G}, {SystemColors.ControlDarkDarkColor.B})"           'grau kontrast
            Dim Colwindow As String = $"rgb({SystemColors.WindowColor.R}, {SystemColors.WindowColor.G}, {SystemColors.WindowColor.B})"

            '----------------------------------------------------------------------------
            '                     Berechne die Bildgrenzen
            '----------------------------------------------------------------------------

            'Initialisiere die Bildgrenzen auf den Wert der ersten Kachel aus der Liste
            Dim Kachelposition As Kachel = KachelListe(0)
            ' The bounds start from the first tile; the check at the start of this handler
            ' ensures there is one.
            BildLi = Kachelposition.xMitte
            BildRe = Kachelposition.xMitte
            BildUn = Kachelposition.yMitte
            BildOb = Kachelposition.yMitte

            'anhand der Positionen in der Kachelliste durchgehen und die Bildgrenzen ermitteln
            For iKachel As Integer = 1 To KachelListe.Count - 1
                BildLi = Math.Min(BildLi, KachelListe(iKachel).xMitte)
                BildRe = Math.Max(BildRe, KachelListe(iKachel).xMitte)
                BildUn = Math.Max(BildUn, KachelListe(iKachel).yMitte)
                BildOb = Math.Min(BildOb, KachelListe(iKachel).yMitte)
            Next

            'Rand zu den Bildgrenzen hinzufügen
            BildLi -= 31
            BildRe += 31
            BildUn += 31
            BildOb -= 31

            'Breite und Höhe des Bildes ermitteln 
            Dim Bildrechteck As New Rect With {.X = BildLi, .Y = BildOb,
                              .Width = BildRe - BildLi, .Height = BildUn - BildOb}
            '--------------------------------------------------------------------------

            '--------------------------------------------------------------------------
            'Neue XML-Datei mit den Einstellungen anlegen
            Dim setting As New Xml.XmlWriterSettings With {.Indent = True, .Encoding = System.Text.Encoding.Unicode}
            ' fertige Einstellungen für Xml.XmlWriter festlegen
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(neu, setting)
                'Kopftext in die SVG-Datei einfügen
                '--------------------------------------------------------------------------
                writer.WriteStartDocument()
                writer.WriteComment("Daten von dem Programm Hutkachel von Jallevo Garbeza.")
                ' The SVG 1.1 DOCTYPE is written; MnDateiÖffnen skips DTDs, so it can read this
                ' file back.
                writer.WriteDocType("svg", "-//W3C//DTD SVG 1.1//EN", "http://www.w3.org/Graphics/SVG/1.1/DTD/svg11.dtd", Nothing)
                writer.WriteStartElement("svg", "http://www.w3.org/2000/svg")
                ' viewBox is the margin box formatted with the invariant culture, so the four
                ' numbers use decimal points and are separated by commas.
                writer.WriteAttributeString("viewBox", Bildrechteck.ToString(CI))    'Bildrechteck addieren
                writer.WriteElementString("title", "Einsteinkacheln")
                writer.WriteStartElement("rect")                  'Hintergrundfarbe setzen
                writer.WriteAttributeString("Name", "Hintergrundfarbe")    'Element addieren rect
                writer.WriteAttributeString("x", BildLi.ToString("0.##", CI))    'linke (west) Bildbegrenzung erstellen
                writer.WriteAttributeString("y", BildOb.ToString("0.##", CI))
                writer.WriteAttributeString("width", (BildRe - BildLi).ToString("0.##", CI))
                writer.WriteAttributeString("height", (BildUn - BildOb).ToString("0.##", CI))
                writer.WriteAttributeString("fill", Colwindow)
                writer.WriteEndElement()                          'Element beenden

                '--------------------------------------------------------------------------
                ' Beschreibung der Datei festhalten
                '--------------------------------------------------------------------------
                writer.WriteStartElement("desc")
                writer.WriteStartElement("Beschreibung")
                writer.WriteElementString("Anzahl_Hutkacheln", KachelListe.Count)
                writer.WriteElementString("Datei", LwPfadDatei)
                writer.WriteElementString("Datum", Now.Date)
                writer.WriteEndElement()

                '--------------------------------------------------------------------------
                'Kacheldaten schreiben
                '--------------------------------------------------------------------------
                writer.WriteStartElement("KachelListe")
                writer.WriteAttributeString("Variante", "01")
                For i As Integer = 0 To KachelListe.Count - 1
                    writer.WriteStartElement("kachel")
                    writer.WriteAttributeString("lage", CType(KachelListe(i).lage, String))
                    writer.WriteAttributeString("xMitte", KachelListe(i).xMitte.ToString(CI))
                    writer.WriteAttributeString("yMitte", KachelListe(i).yMitte.ToString(CI))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
                writer.WriteEndElement()                          'Element beenden

                '
                ' SVG Anweisungen für alle Kacheln
                '
                writer.WriteStartElement("g")                     'Element addieren g
                writer.WriteAttributeString("id", "Einsteinkacheln")
                For i As Integer = 0 To KachelListe.Count - 1
                    Dim lage As Integer = KachelListe(i).lage
                    Dim Mittel_x As Double = KachelListe(i).xMitte
                    Dim Mittel_y As Double = KachelListe(i).yMitte

                    Dim PKachel As New PointCollection
                    For ipkt As Integer = 0 To 24 Step 2
                        Dim Neu_pkt As Point
                        ' Vertices are rounded to two decimals. PointCollection.ToString(CI)
                        ' writes them as "x,y x,y …", the syntax SVG uses for points.
                        Neu_pkt.X = Math.Round(koor(lage)(ipkt) + Mittel_x, 2)
                        Neu_pkt.Y = Math.Round(koor(lage)(ipkt + 1) + Mittel_y, 2)
                        PKachel.Add(Neu_pkt)
                    Next

                    'Neue Kachel hinzufügen
                    writer.WriteStartElement("polygon")
                    ' The id is the tile's list index, so polygon ids run from 0 in list order.
                    writer.WriteAttributeString("id", i)
                    writer.WriteAttributeString("points", PKachel.ToString(CI))
                    writer.WriteAttributeString("stroke", ColDarkDark)
                    writer.WriteAttributeString("stroke-width", "1")
                    ' Color.ToString gives "#AARRGGBB", so keeping the last six characters drops
                    ' the alpha. Example: Color.FromRgb(255, 0, 0) gives "#FFFF0000" and becomes
                    ' "#FF0000".
                    Dim farbe As String = Füllfarbfeld(lage).ToString
                    farbe = "#" & Right(farbe, 6)
                    writer.WriteAttributeString("fill", farbe)
                    writer.WriteEndElement()                      'Element polygon beenden
                Next
                writer.WriteEndElement()                          'Element g beenden
                writer.WriteEndElement()                          'Element svg beenden
                writer.WriteEndDocument()
            End Using

        End If
    End Sub

    '-----------------------------------------------
    ' CSV-Datei speichern
    Private Sub MnAusgebenCSV(sender As Object, e As RoutedEventArgs)
        Dim dat As String = IO.Path.GetFileNameWithoutExtension(LwPfadDatei)
        Dim drt As String = IO.Path.GetDirectoryName(LwPfadDatei)
        If drt.Last <> "\" Then
            drt &= "\"
        End If
        Dim smf As New Microsoft.Win32.SaveFileDialog
        With smf
            .FileName = dat                                            ' Default-Dateiname
            .InitialDirectory = drt
            .Filter = "CSV Dateien (*.csv)|*.csv|Textdateien (*.txt)|*.txt|Alle Dateien (*.*)|*.*"
            .DefaultExt = "csv"                                  ' Erweiterung einfügen 
            .Title = "KachelListe in CSV-Datei speichern"
        End With

        If smf.ShowDialog() = True Then
            '-------------------------------------------------------------------
            'Neue CSV-Datei anlegen
            Dim neu As String = smf.FileName
            'Kacheldaten schreiben

            Using sw As New StreamWriter(neu)
                ' Each line reads lage,xMitte,yMitte in the invariant culture, for example
                ' "8,125.5,220.5", which is the format MnEinfügenCSV reads. An empty list produces
                ' an empty file.
                For i As Integer = 0 To KachelListe.Count - 1
                    '-----------------------------------
                    sw.WriteLine($"{KachelListe(i).lage.ToString(CI)},{KachelListe(i).xMitte.ToString(CI)},{KachelListe(i).yMitte.ToString(CI)}")
                Next
            End Using

        End If
    End Sub

    '-----------------------------------------------
    ' Kachelmuster ganz links oben positionieren
    Private Sub MnSchiebenLinksOben(sender As Object, e As RoutedEventArgs)
        Dim BLi As Double
        Dim BRe As Double
        Dim BOb As Double
        Dim BUn As Double

        ' Every centre is moved by the outline bounds so the pattern's left and top edges land at
        ' 0. Example: bounds starting at x −50 and y 20 move a tile centred at (0, 100) to (50,
        ' 80). With an empty list the bounds are zeros and the loop does nothing.
        BildgrenzenBerechnen(BLi, BRe, BOb, BUn)

        '-------------------------------------------------------------------
        Zei.Children.Clear()      'Kachel-Elemente löschen
        For iKache As Integer = 0 To KachelListe.Count - 1
            Dim neueKachel As Kachel
            neueKachel.lage = KachelListe(iKache).lage
            neueKachel.xMitte = KachelListe(iKache).xMitte - BLi
            neueKachel.yMitte = KachelListe(iKache).yMitte - BOb
            KachelListe(iKache) = neueKachel
            KachelZeichnen(neueKachel.lage, neueKachel.xMitte, neueKachel.yMitte, Zei)
        Next
        If ToggleButtonMarkierung.IsChecked Then                  'Markierung darstellen
            Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
            Markierung.Data = Kreismarke

            'Daten der transformierten Markierung
            Markierung.RenderTransform = Transformer 'Leinwandtransform durchführen oder gleich setzen
            Zei.Children.Add(Markierung)
        End If
    End Sub

    '-----------------------------------------------
    ' Kachelmuster um Δx, Δy schieben
    Private Sub MnSchiebenXY(sender As Object, e As RoutedEventArgs)

        Dim Info As New StringBuilder
        Info.AppendLine("Schieben aller Kacheln durch Eingabe")
        Info.AppendLine("der Verschiebung in X- und in Y-Richtung.")
        Info.AppendLine("Format:")
        Info.AppendLine("X-Verschiebung Leerzeichen Y-Verschiebung")
        Info.AppendLine("Beispiel: 125,5 220,5")
        Dim Inputxy As String = InputBox(Info.ToString, "Alle Kacheln verschieben")
        If Inputxy = "" Then
            Exit Sub
        Else
            Try
                ' Same input rules as MnEinfügenKachel: two numbers separated by a space, current
                ' culture, no point. Example: "125,5 220,5" adds 125.5 to every x and 220.5 to
                ' every y.
                If InStr(Inputxy, ".") > 0 Then
                    Throw New Exception("Dezimalpunkt ist nicht erlaubt. Verwenden Sie ein Komma als Dezimaltrennzeichen.")
                End If
                Inputxy = LTrim(Inputxy)
                Dim Ilen As Integer = Len(Inputxy)
                Dim Iplace As Integer = InStr(Inputxy, " ")

                Dim Istr As String = Strings.Left(Inputxy, Iplace)
                Dim xMitte As Double = Double.Parse(Istr)
                Inputxy = Right(Inputxy, Ilen - Iplace)

                Dim yMitte As Double = Double.Parse(Inputxy)

                '-------------------------------------------------------------------
                Zei.Children.Clear()      'Kachel-Elemente löschen
                For iKache As Integer = 0 To KachelListe.Count - 1
                    Dim neueKachel As Kachel
                    neueKachel.lage = KachelListe(iKache).lage
                    neueKachel.xMitte = KachelListe(iKache).xMitte + xMitte
                    neueKachel.yMitte = KachelListe(iKache).yMitte + yMitte
                    KachelListe(iKache) = neueKachel
                    KachelZeichnen(neueKachel.lage, neueKachel.xMitte, neueKachel.yMitte, Zei)
                Next
                If ToggleButtonMarkierung.IsChecked Then                  'Markierung darstellen
                    Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                    Markierung.Data = Kreismarke

                    'Daten der transformierten Markierung
                    Markierung.RenderTransform = Transformer 'Leinwandtransform durchführen oder gleich setzen
                    Zei.Children.Add(Markierung)
                End If
            Catch ex As Exception
                MessageBox.Show("Fehler in der Eingabe" & vbCrLf & Inputxy & vbCrLf & ex.Message, "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    '-----------------------------------------------
    ' Kachelmuster drehen in Vielfache von 90°
    Private Sub MnDrehen90Grad(sender As Object, e As RoutedEventArgs)
        Dim BLi As Double
        Dim BRe As Double
        Dim BOb As Double
        Dim BUn As Double

        ' The bounds give the proposed centre of rotation; with no tiles the proposal is "0 0".
        BildgrenzenBerechnen(BLi, BRe, BOb, BUn)

        ' The proposed centre of rotation is the middle of the polygon bounds. It is written with
        ' CStr in the current culture, the same culture Double.TryParse uses to read it back. X is
        ' the text before the first space and Y the text after it. Without a space X is empty, and
        ' the input is rejected as an X-Koordinate.
        Dim Drehpunkt As String = InputBox("Bitte den Drehpunkt eingeben. Format:" & vbCrLf &
                                            "X-Koordinate [Leerzeichen] Y-Koordinate", "Drehen 90°", CStr((BLi + BRe) / 2) & " " & CStr((BOb + BUn) / 2))
        If Drehpunkt = "" Then
            Exit Sub
        Else
            Dim xDrehp, yDrehp As Double
            Dim BpKoord As Integer = Math.Max(InStr(Drehpunkt, " "), 1)
            If Double.TryParse(Strings.Left(Drehpunkt, BpKoord - 1), xDrehp) = False Then
                MessageBox.Show(Strings.Left(Drehpunkt, BpKoord - 1) & "kann nicht die X-Koordinate sein!", "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If Double.TryParse(Right(Drehpunkt, Len(Drehpunkt) - BpKoord), yDrehp) = False Then
                MessageBox.Show(Right(Drehpunkt, Len(Drehpunkt) - BpKoord) & "kann nicht die Y-Koordinate sein!", "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            'Drehung des Muster
            Dim Drehung As RotateTransform = New RotateTransform With {.Angle = -90.0,
                                                                       .CenterX = xDrehp, .CenterY = yDrehp}
            '-------------------------------------------------------------------
            For iKachel As Integer = 0 To KachelListe.Count - 1
                ' Turning a centre does not turn the outline, so each tile's lage advances by 3
                ' within its group of 12 (0–11 or 12–23). MnDrehen30Grad advances by 1 for −30°,
                ' so one lage step goes with 30°. Example: lage 10 becomes 0 · 12 + 13 mod 12 = 1,
                ' and lage 22 becomes 12 + 25 mod 12 = 13.
                Dim lage As Integer = (KachelListe(0).lage \ 12) * 12 + (KachelListe(0).lage + 3) Mod 12
                Dim Mittel_x As Double = KachelListe(0).xMitte
                Dim Mittel_y As Double = KachelListe(0).yMitte
                ' RotateTransform.Transform turns the centre about (xDrehp, yDrehp). WPF's y axis
                ' points down, so the negative angle turns counterclockwise on screen.
                Dim Darstell As Point = Drehung.Transform(New Point(Mittel_x, Mittel_y))

                '-----------------------------------------------------------------------
                'erste Kachel von der Kachelliste entfernen und gedreht am Ende einfügen
                '-----------------------------------------------------------------------
                Dim nutzKachel As Kachel
                nutzKachel.lage = lage
                nutzKachel.xMitte = Darstell.X
                nutzKachel.yMitte = Darstell.Y
                '-----------------------------------------------------------------------
                KachelListe.RemoveAt(0)        ' erste Kachel aus der Kachelliste löschen
                KachelListe.Add(nutzKachel)    ' gedrehte Kachel am Ende einfügen
                '-----------------------------------------------------------------------
            Next

            '-------------------------------------------------------------------
            Zei.Children.Clear()      'Kachel-Elemente löschen
            ' Order is unchanged, so iMarkierung still points at the same tile after the redraw.
            For iKache As Integer = 0 To KachelListe.Count - 1
                Dim neueKachel As Kachel = KachelListe(iKache)
                KachelZeichnen(neueKachel.lage, neueKachel.xMitte, neueKachel.yMitte, Zei)
            Next
            If ToggleButtonMarkierung.IsChecked Then                  'Markierung darstellen
                Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                Markierung.Data = Kreismarke

                'Daten der transformierten Markierung
                Markierung.RenderTransform = Transformer 'Leinwandtransform durchführen oder gleich setzen
                Zei.Children.Add(Markierung)
            End If
        End If
    End Sub

    '-----------------------------------------------
    ' Kachelmuster drehen in Vielfachen von 30°
    Private Sub MnDrehen30Grad(sender As Object, e As RoutedEventArgs)
        Dim BLi As Double
        Dim BRe As Double
        Dim BOb As Double
        Dim BUn As Double

        BildgrenzenBerechnen(BLi, BRe, BOb, BUn)

        ' Prompt and parsing work exactly as in MnDrehen90Grad, including the proposed centre from
        ' the outline bounds.
        Dim Drehpunkt As String = InputBox("Bitte den Drehpunkt eingeben. Format:" & vbCrLf &
                                            "X-Koordinate [Leerzeichen] Y-Koordinate", "Drehen 30°", CStr((BLi + BRe) / 2) & " " & CStr((BOb + BUn) / 2))
        If Drehpunkt = "" Then
            Exit Sub
        Else
            Dim xDrehp, yDrehp As Double
            Dim BpKoord As Integer = Math.Max(InStr(Drehpunkt, " "), 1)
            If Double.TryParse(Strings.Left(Drehpunkt, BpKoord - 1), xDrehp) = False Then
                MessageBox.Show(Strings.Left(Drehpunkt, BpKoord - 1) & "kann nicht die X-Koordinate sein!", "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If Double.TryParse(Right(Drehpunkt, Len(Drehpunkt) - BpKoord), yDrehp) = False Then
                MessageBox.Show(Right(Drehpunkt, Len(Drehpunkt) - BpKoord) & "kann nicht die Y-Koordinate sein!", "Eingabefehler", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            'Drehung des Muster
            Dim Drehung As RotateTransform = New RotateTransform With {.Angle = -30.0,
                                                                       .CenterX = xDrehp, .CenterY = yDrehp}
            '-------------------------------------------------------------------
            For iKachel As Integer = 0 To KachelListe.Count - 1
                ' One lage step per −30° inside the group. Example: lage 11 becomes 0 + 12 mod 12
                ' = 0, and lage 23 becomes 12 + 24 mod 12 = 12.
                Dim lage As Integer = (KachelListe(0).lage \ 12) * 12 + (KachelListe(0).lage + 1) Mod 12
                Dim Mittel_x As Double = KachelListe(0).xMitte
                Dim Mittel_y As Double = KachelListe(0).yMitte
                Dim Darstell As Point = Drehung.Transform(New Point(Mittel_x, Mittel_y))

                '-----------------------------------------------------------------------
                'erste Kachel von der Kachelliste entfernen und gedreht am Ende einfügen
                '-----------------------------------------------------------------------
                Dim nutzKachel As Kachel
                nutzKachel.lage = lage
                nutzKachel.xMitte = Darstell.X
                nutzKachel.yMitte = Darstell.Y
                '-----------------------------------------------------------------------
                KachelListe.RemoveAt(0)        ' erste Kachel aus der Kachelliste löschen
                KachelListe.Add(nutzKachel)    ' gedrehte Kachel am Ende einfügen
                '-----------------------------------------------------------------------
            Next

            '-------------------------------------------------------------------
            Zei.Children.Clear()      'Kachel-Elemente löschen
            For iKache As Integer = 0 To KachelListe.Count - 1
                Dim neueKachel As Kachel = KachelListe(iKache)
                KachelZeichnen(neueKachel.lage, neueKachel.xMitte, neueKachel.yMitte, Zei)
            Next
            If ToggleButtonMarkierung.IsChecked Then                  'Markierung darstellen
                Kreismarke.Center = New Point(KachelListe(iMarkierung).xMitte, KachelListe(iMarkierung).yMitte)
                Markierung.Data = Kreismarke

                'Daten der transformierten Markierung
                Markierung.RenderTransform = Transformer 'Leinwandtransform durchführen oder gleich setzen
                Zei.Children.Add(Markierung)
            End If
        End If
    End Sub

    '-----------------------------------------------
    ' Ansicht der Kachelpalette links, rechts, oben ein-oder ausschalten
    Private Sub AnsichtKachelpaletten(sender As Object, e As RoutedEventArgs)
        ' Hidden, unlike Collapsed, keeps each palette's space in the layout.
        If KachelpaletteOb.IsChecked Then
            ZeiOben.Visibility = Visibility.Visible
        Else
            ZeiOben.Visibility = Visibility.Hidden
        End If
        If KachelpaletteLi.IsChecked Then
            ZeiLinks.Visibility = Visibility.Visible
        Else
            ZeiLinks.Visibility = Visibility.Hidden
        End If
        If KachelpaletteRe.IsChecked Then
            ZeiRechts.Visibility = Visibility.Visible
        Else
            ZeiRechts.Visibility = Visibility.Hidden
        End If

        ' UpdateLayout runs first so the redraw reads the current ActualWidth and ActualHeight.
        DockPanele.UpdateLayout()
        KachelpalettenNeuZeichnen()
    End Sub

    '-----------------------------------------------
    ' Zoom Alles - Zoomen der Größe so, dass das gesamte Muster sichtbar wird
    Private Sub MnZoomAlles(sender As Object, e As RoutedEventArgs)
        Dim BildLi As Double
        Dim BildRe As Double
        Dim BildOb As Double
        Dim BildUn As Double
        If KachelListe.Count > 0 Then
            ' The view is fitted to the outline bounds. The smaller ratio becomes the zoom, the
            ' tighter axis is pinned to the canvas edge and the other is centred. Example: canvas
            ' 800 × 600 and bounds x 0..200, y 0..300 give XVerh 4 and yVerh 2, so zoom 2, OffsetY
            ' 0 and OffsetX (800 − 2 · 200) / 2 = 200. The pattern then spans x 200 to 600.
            BildgrenzenBerechnen(BildLi, BildRe, BildOb, BildUn)

            Dim XVerh As Double = Zei.ActualWidth / (BildRe - BildLi)
            Dim yVerh As Double = Zei.ActualHeight / (BildUn - BildOb)
            Dim ZoomFaktor, Offset_X, Offset_y As Double
            If XVerh >= yVerh Then
                ZoomFaktor = yVerh
                Offset_y = -ZoomFaktor * BildOb
                Offset_X = (Zei.ActualWidth - ZoomFaktor * (BildLi + BildRe)) / 2
            Else
                ZoomFaktor = XVerh
                Offset_X = -ZoomFaktor * BildLi
                Offset_y = (Zei.ActualHeight - ZoomFaktor * (BildUn + BildOb)) / 2
            End If
            '----------------------------------------
            '   Zoomfaktor und Verschiebung ausführen
            '----------------------------------------
            Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor, .OffsetX = Offset_X, .OffsetY = Offset_y}

            InfoTextBox.Content = "Zoom Alles eingestellt"
        Else
            InfoTextBox.Content = "Zoom Alles nicht möglich, es sind keine Kacheln vorhanden!"
            MessageBox.Show("Es sind keine Kacheln vorhanden!", "Zoom Alles nicht ausgeführt")
        End If
    End Sub

    '-----------------------------------------------
    ' Zoom - eins zu eins
    Private Sub MnZoom1zu1(sender As Object, e As RoutedEventArgs)
        ' With the identity matrix, one pattern unit is one canvas pixel and the pattern origin is
        ' the canvas's top-left corner.
        Transformer.Matrix = New Matrix With {.M11 = 1.0, .M12 = 0.0, .M21 = 0.0, .M22 = 1.0, .OffsetX = 0.0, .OffsetY = 0.0}
    End Sub

    '-----------------------------------------------
    ' Verschiebung des gesamte Muster per Eingabe
    Private Sub MnZoomPan(sender As Object, e As RoutedEventArgs)
        Dim Infotext As String = "Verschiebung im Format:" & vbCrLf & vbCrLf
        Infotext &= "   X [Leerzeichen] Y   " & vbCrLf & vbCrLf
        Infotext &= "eingeben" & vbCrLf & vbCrLf
        Infotext &= "Hinweis: Pan besser ausführen durch Ziehen mit der rechten Maustaste"
        Dim DialogTitel As String = "Pan numerisch"
        Dim eingabe As String = Trim(InputBox(Infotext, DialogTitel))

        If eingabe = "" Then Exit Sub
        Try
            ' Vector.Parse reads the text with the invariant culture, so a point is the decimal
            ' separator.
            Dim XYVersch As Vector = Vector.Parse(eingabe)
            ' Multiplying a Vector by a Matrix applies only scale and rotation, not the offset, so
            ' the shift is entered in pattern units. Example: at zoom 2, the input "10 5" moves
            ' the view by 20 and 10 pixels.
            XYVersch = Vector.Multiply(XYVersch, Transformer.Matrix)
            Dim ZoomFaktor, VerschiebungX, VerschiebungY As Double
            ZoomFaktor = Transformer.Matrix.M11
            VerschiebungX = Transformer.Matrix.OffsetX + XYVersch.X
            VerschiebungY = Transformer.Matrix.OffsetY + XYVersch.Y
            Transformer.Matrix = New Matrix(ZoomFaktor, 0, 0, ZoomFaktor, VerschiebungX, VerschiebungY)
        Catch ex As Exception
            MessageBox.Show("Eingabefehler:" & vbCrLf & ex.Message, DialogTitel, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    '-----------------------------------------------
    ' Zoom + auf die Mitte der Leinwand
    Private Sub MnZoomNäher(sender As Object, e As RoutedEventArgs)
        ' Doubles the zoom about the canvas centre: the new offset is 2 · offset − size / 2, which
        ' keeps the pattern point at the centre fixed. Example: width 800, zoom 1, offset 0: the
        ' centre shows pattern x 400, and afterwards 400 · 2 − 400 = 400.
        Dim Vergrößerung As Double = 2.0                   ' Vergrößerungskonstante
        Dim xVerschieb As Double = -0.5

        Dim ZoomFaktor, xMove, yMove As Double
        ZoomFaktor = Transformer.Matrix.M11
        xMove = Transformer.Matrix.OffsetX
        yMove = Transformer.Matrix.OffsetY
        ZoomFaktor *= Vergrößerung
        xMove *= Vergrößerung
        yMove *= Vergrößerung
        xMove += Zei.ActualWidth * xVerschieb
        yMove += Zei.ActualHeight * xVerschieb

        Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor, .OffsetX = xMove, .OffsetY = yMove}
    End Sub

    '-----------------------------------------------
    ' Zoom - auf die Mitte der Leinwand
    Private Sub MnZoomWeiter(sender As Object, e As RoutedEventArgs)
        ' Halves the zoom about the canvas centre: the new offset is offset / 2 + size / 4.
        ' Example: width 800, zoom 1, offset 0: pattern x 400 then shows at 400 · 0.5 + 200 = 400.
        Dim Vergrößerung As Double = 0.5                   ' Vergrößerungskonstante
        Dim xVerschieb As Double = 0.25

        Dim ZoomFaktor, xMove, yMove As Double
        ZoomFaktor = Transformer.Matrix.M11
        xMove = Transformer.Matrix.OffsetX
        yMove = Transformer.Matrix.OffsetY
        ZoomFaktor *= Vergrößerung
        xMove *= Vergrößerung
        yMove *= Vergrößerung
        xMove += Zei.ActualWidth * xVerschieb
        yMove += Zei.ActualHeight * xVerschieb

        Transformer.Matrix = New Matrix With {.M11 = ZoomFaktor, .M22 = ZoomFaktor, .OffsetX = xMove, .OffsetY = yMove}
    End Sub

    '-----------------------------------------------
    ' Bildinformation
    '-----------------------------------------------

    Private Sub MnInfoHilfeOrientierung(sender As Object, e As RoutedEventArgs)
        ' Lists the right-drag pan, the wheel zoom and the modifier-drag zoom box that the Zei
        ' handlers implement.
        Dim Infotext As String = "         Bild schieben -> Ziehen mit rechter Maustaste" & vbCrLf
        Infotext &= "Bild größer-kleiner -> Mausrad" & vbCrLf
        Infotext &= "        Zoom Fenster -> [Strg] + Ziehen mit rechter Maustaste" & vbCrLf
        MessageBox.Show(Infotext, "Orientierung im Bild")
    End Sub

    Private Sub MnInfoHilfeBedienung(sender As Object, e As RoutedEventArgs)
        Dim Infotext As New StringBuilder
        ' The text describes palette picking, moving the marker, deleting with X and the magnet,
        ' matching ButtonLöschen_Klick and Zei_MouseLeftButtonDown.
        Infotext.Append("Einstein-Kacheln verlegen").AppendLine()
        Infotext.Append("-------------------------").AppendLine()
        Infotext.AppendLine()
        Infotext.Append("Um eine Einstein-Kachel zu verlegen, wird sie in der Palette links ")
        Infotext.Append("angeklickt und auf der freien Fläche platziert.")
        Infotext.AppendLine()
        Infotext.Append("Mit einem Klick auf die Pfeile im Menu oder den Pfeiltasten im Nummernblock ")
        Infotext.Append("wird die Markierung ● auf eine andere Kachel verschoben. ")
        Infotext.Append("Eine markierte Kachel kann mit [X] gelöscht werden. ")
        Infotext.Append("Sind alle Markierung ausgeschaltet, lassen sich alle Kacheln auf einmal löschen.")
        Infotext.AppendLine()
        Infotext.Append("Beachte, daß eine markierte Kachel 'magnetisch' ist. Eine neue Kachel wird beim Ablegen ")
        Infotext.Append("an die 'magnetische' Kachel passgenau angelegt. ")
        Infotext.Append("Lege die neue Kachel deshalb nahe der Zielkachel ab und achte darauf, dass ihre Lage zur ")
        Infotext.Append("vorhandenen Kachel passt. Am besten gelingt alles über ausprobieren.")
        Infotext.AppendLine()
        Infotext.Append("Im Dateimenü kann das Muster gespeichert bzw. geladen werden. ")
        Infotext.Append("Fragen zum Programm beantwortet Computerclub Sytavan '90 e. V. über info@landario.de")
        MessageBox.Show(Infotext.ToString, "Bedienungsanleitung")
    End Sub

    Private Sub MnInfoBildgrenzen(sender As Object, e As RoutedEventArgs)
        Dim BildLi As Double
        Dim BildRe As Double
        Dim BildOb As Double
        Dim BildUn As Double
        If KachelListe.Count > 0 Then
            ' These are outline bounds from BildgrenzenBerechnen, so width and height include the
            ' tile extents. Values are printed in the current culture.
            BildgrenzenBerechnen(BildLi, BildRe, BildOb, BildUn)
            'Ausgabe
            Dim Infotext As New StringBuilder
            Infotext.AppendLine("Links")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bildgrenze Links = {BildLi}")
            Infotext.AppendLine()
            Infotext.AppendLine("Rechts")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bildgrenze Rechts = {BildRe}")
            Infotext.AppendLine()
            Infotext.AppendLine("Oben")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bildgrenze Oben = {BildOb}")
            Infotext.AppendLine()
            Infotext.AppendLine("Unten")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bildgrenze Unten = {BildUn}")
            '--------------------------------------------
            Infotext.AppendLine()
            Infotext.AppendLine("Bildbreite")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bildbreite = {BildRe - BildLi}")
            Infotext.AppendLine()
            Infotext.AppendLine("Bildhöhe")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Bilhöhe = {BildUn - BildOb}")
            Infotext.AppendLine()
            Infotext.AppendLine("Bildmitte")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"BilMitte X = {(BildRe + BildLi) / 2}")
            Infotext.AppendLine($"BilMitte Y = {(BildUn + BildOb) / 2}")
            Infotext.AppendLine()

            MessageBox.Show(Infotext.ToString(), "Bildgrenzen")
            InfoTextBox.Content = "Bildgrenzen berechnet"
        Else
            InfoTextBox.Content = "Berechnung nicht möglich, es sind keine Kacheln vorhanden!"
            MessageBox.Show("Es sind keine Kacheln vorhanden!", "Berechnung nicht möglich")
        End If
    End Sub

    ''' <summary>
    ''' Works on tile centres, not outlines, and keeps every index tied at an extreme: a strictly
    ''' more extreme centre resets the index list, while an equal one is appended. yUn collects the
    ''' largest y and yOb the smallest. Example: centres at x 5, 2 and 2 give xLi 2 with indices 1
    ''' and 2.
    ''' </summary>
    Private Sub MnInfoRandkacheln(sender As Object, e As RoutedEventArgs)
        Dim xLiIdx As New List(Of Integer)   ' west
        Dim xReIdx As New List(Of Integer)   ' ost
        Dim yUnIdx As New List(Of Integer)   ' nord
        Dim yObIdx As New List(Of Integer)   ' süd

        If KachelListe.Count > 0 Then

            Dim xLi As Double = KachelListe(0).xMitte
            Dim xRe As Double = KachelListe(0).xMitte
            Dim yUn As Double = KachelListe(0).yMitte
            Dim yOb As Double = KachelListe(0).yMitte
            xLiIdx.Add(0)
            xReIdx.Add(0)
            yObIdx.Add(0)
            yUnIdx.Add(0)

            'Suche die westlichsten, östlichsten, nördlichsten, südlichsten Kachelausfüllungen
            For i As Integer = 1 To KachelListe.Count - 1
                If xLi > KachelListe(i).xMitte Then       'wenn die Kachel weiter westlich liegt wie gemerkt,
                    xLi = KachelListe(i).xMitte           'dann merken,
                    xLiIdx.Clear()                        'Index zuvor befüllter List-Inhalt löschen und
                    xLiIdx.Add(i)                         'Index hinzufügen
                ElseIf xLi = KachelListe(i).xMitte Then   'wenn die Kachel genauso weit weg - dann Index einfügen
                    xLiIdx.Add(i)
                End If
                If xRe < KachelListe(i).xMitte Then       'wenn die Kachel weiter östlich liegt wie gemerkt,
                    xRe = KachelListe(i).xMitte           'dann merken,
                    xReIdx.Clear()                        'Index zuvor befüllter List-Inhalt löschen und
                    xReIdx.Add(i)                         'Index hinzufügen
                ElseIf xRe = KachelListe(i).xMitte Then   'wenn die Kachel genauso weit weg - dann Index einfügen
                    xReIdx.Add(i)
                End If
                If yUn < KachelListe(i).yMitte Then       'wenn die Kachel weiter nördlich liegt wie gemerkt,
                    yUn = KachelListe(i).yMitte           'dann merken,
                    yUnIdx.Clear()                        'Index zuvor befüllter List-Inhalt löschen und
                    yUnIdx.Add(i)                         'Index hinzufügen
                ElseIf yUn = KachelListe(i).yMitte Then   'wenn die Kachel genauso weit weg - dann Index einfügen
                    yUnIdx.Add(i)
                End If
                If yOb > KachelListe(i).yMitte Then       'wenn die Kachel weiter südlich liegt wie gemerkt,
                    yOb = KachelListe(i).yMitte           'dann merken,
                    yObIdx.Clear()                        'Index zuvor befüllter List-Inhalt löschen und
                    yObIdx.Add(i)                         'Index hinzufügen
                ElseIf yOb = KachelListe(i).yMitte Then   'wenn die Kachel genauso weit weg - dann Index hinzufügen
                    yObIdx.Add(i)
                End If
            Next

            'Berechne den Mittelpunkt der Kachelmuster-Ausfüllung
            Dim midx As Double = (xLi + xRe) / 2
            Dim midy As Double = (yOb + yUn) / 2

            'Die mittigste Kachel suchen
            'Quadrate der x- und y-Abstände vom Kachelliste-Element zum Kachelmuster-Mittelpunkt 
            Dim MidexMinimum As Double = KachelListe(0).xMitte - midx
            Dim MideyMinimum As Double = KachelListe(0).yMitte - midy
            'Quadrat des Abstandes
            Dim Dsquare As Double = MidexMinimum * MidexMinimum + MideyMinimum * MideyMinimum
            'Merke den Index der mittigsten Kachel (über das Quadrat des Abstandes)
            Dim DsquareMinimum As Double = Dsquare
            Dim mittig As New List(Of Integer)
            mittig.Add(0)

            'Alle Kachel der Liste durchgehen und die Minima finden!
            For i As Integer = 1 To KachelListe.Count - 1
                Dim midissx As Double = KachelListe(i).xMitte - midx
                Dim midissy As Double = KachelListe(i).yMitte - midy

                'Ermittle das Quadrat des Abstandes von der Kachel zum Mittelpunkt 
                Dsquare = midissx * midissx + midissy * midissy
                If DsquareMinimum > Dsquare Then
                    DsquareMinimum = Dsquare
                    mittig.Clear()
                    mittig.Add(i)
                ElseIf DsquareMinimum = Dsquare Then
                    mittig.Add(i)
                End If
            Next

            'Ausgabe
            Dim Infotext As New StringBuilder
            Infotext.AppendLine("Links")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"X-Koordinate = {xLi}")
            ' IIf picks the singular or plural label from the number of tied indexes.
            Infotext.Append(CStr(IIf(xLiIdx.Count = 1, "Kachelindex:", "Kachelindizes:")))
            For Each ist As Integer In xLiIdx
                Infotext.Append(" ")
                Infotext.Append(ist)
            Next
            Infotext.AppendLine()
            Infotext.AppendLine()
            Infotext.AppendLine("Rechts")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"X-Koordinate = {xRe}")
            Infotext.Append(CStr(IIf(xReIdx.Count = 1, "Kachelindex:", "Kachelindizes:")))
            For Each ist As Integer In xReIdx
                Infotext.Append(" ")
                Infotext.Append(ist)
            Next
            Infotext.AppendLine()
            Infotext.AppendLine()
            Infotext.AppendLine("Oben")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Y-Koordinate = {yOb}")
            Infotext.Append(CStr(IIf(yObIdx.Count = 1, "Kachelindex:", "Kachelindizes:")))
            For Each ist As Integer In yObIdx
                Infotext.Append(" ")
                Infotext.Append(ist)
            Next
            Infotext.AppendLine()
            Infotext.AppendLine()
            Infotext.AppendLine("Unten")
            Infotext.AppendLine("-----------------")
            Infotext.AppendLine($"Y-Koordinate = {yUn}")
            Infotext.Append(CStr(IIf(yUnIdx.Count = 1, "Kachelindex:", "Kachelindizes:")))
            For Each ist As Integer In yUnIdx
                Infotext.Append(" ")
                Infotext.Append(ist)
            Next
            Infotext.AppendLine()
            Infotext.AppendLine()
            Infotext.AppendLine("Mitte")
            Infotext.AppendLine("-----------------")
            Infotext.Append(CStr(IIf(mittig.Count = 1, "Kachelindex:", "Kachelindizes:")))
            For Each ist As Integer In mittig
                Infotext.Append(" ")
                Infotext.Append(ist)
            Next

            MessageBox.Show(Infotext.ToString(), "Außen und mittig liegende Kacheln")
            InfoTextBox.Content = "Außen und mittig liegende Kacheln bestimmt"
        Else
            InfoTextBox.Content = "Berechnung nicht möglich, es sind keine Kacheln vorhanden!"
            MessageBox.Show("Es sind keine Kacheln vorhanden!", "Berechnung nicht möglich")
        End If
    End Sub

    ''' <summary>
    ''' Anz has 25 slots (0 to 24), indexed directly by lage. Only 0 to 23 are listed, and the total
    ''' is taken from the list itself.
    ''' </summary>
    Private Sub MnInfoAnzahl(sender As Object, e As RoutedEventArgs)
        'Bestimme die Anzahl der vorhandenen Kacheln
        Dim Anz(24) As Integer
        For i As Integer = 0 To KachelListe.Count - 1              'anhand der Positionen in der Kachelliste durchgehen
            Dim Art As Kachel = KachelListe(i)
            Dim iArt As Integer = Art.lage
            Anz(iArt) += 1
        Next
        Dim Infotext As New StringBuilder
        Infotext.Append("Anzahl der Kacheln pro Lage").AppendLine()
        Infotext.Append("---------------------------").AppendLine()
        Infotext.AppendLine()
        Infotext.AppendLine("Lage   Anzahl")
        For i As Integer = 0 To 23
            Infotext.Append(i.ToString.PadLeft(5))
            Infotext.Append("  ")
            Infotext.Append(Anz(i).ToString.PadLeft(4))
            Infotext.AppendLine()
        Next
        Infotext.AppendLine()
        Infotext.Append("Anzahl gesamt = ")
        Infotext.Append(KachelListe.Count)
        MessageBox.Show(Infotext.ToString(), "Anzahl Kacheln")
    End Sub

    ''' <summary>
    ''' Lists every entry, then shows KachelListe.Count next to Zei.Children.Count. They match when
    ''' only tile polygons are children and differ while the marker, a preview or a zoom box is
    ''' shown, which makes this a quick check of the index rule.
    ''' </summary>
    Private Sub MnInfoKachelliste(sender As Object, e As RoutedEventArgs)
        Dim Infotext As New StringBuilder
        Infotext.Append("Kachelliste").AppendLine()
        Infotext.Append("-----------").AppendLine()
        Infotext.AppendLine()

        For i As Integer = 0 To KachelListe.Count - 1
            Dim Kachel As Kachel = KachelListe(i)
            Infotext.Append("i=")
            Infotext.Append(i.ToString.PadLeft(2))
            Infotext.Append(" Lage=")
            Infotext.Append(Kachel.lage.ToString.PadLeft(2))
            Infotext.Append(" xMitte=")
            Infotext.Append(Kachel.xMitte.ToString(CI))
            Infotext.Append(" yMitte=")
            Infotext.Append(Kachel.yMitte.ToString(CI))
            Infotext.AppendLine()
        Next
        Infotext.AppendLine($"KachelListe.Count = {KachelListe.Count}")
        Infotext.AppendLine($"Zei.Children.Count = {Zei.Children.Count}")
        Infotext.AppendLine($"iMarkierung = {iMarkierung}")
        MessageBox.Show(Infotext.ToString(), "Kachelliste")
    End Sub

    ''' <summary>
    ''' Shows the entry at iMarkierung even when marking is off; iMarkierung is 0 after a load or a
    ''' reset. The colour is printed as Color.ToString gives it, in the form #AARRGGBB.
    ''' </summary>
    Private Sub MnInfoKachel(sender As Object, e As RoutedEventArgs)
        If KachelListe.Count > 0 Then
            Dim Infotext As New StringBuilder
            Infotext.AppendLine("Daten der markierten Kachel")
            Infotext.AppendLine("----------------------------------")
            Infotext.AppendLine()
            Infotext.AppendLine($"Index = {iMarkierung}")
            Infotext.AppendLine($"Lage = {KachelListe(iMarkierung).lage}")
            Infotext.AppendLine($"xMitte = {KachelListe(iMarkierung).xMitte}")
            Infotext.AppendLine($"yMitte = {KachelListe(iMarkierung).yMitte}")
            Infotext.AppendLine($"Farbe = {Füllfarbfeld(KachelListe(iMarkierung).lage)}")

            MessageBox.Show(Infotext.ToString(), "Markierte Kachel")
        Else
            InfoTextBox.Content = "Anzeige nicht möglich, es sind keine Kacheln vorhanden!"
            MessageBox.Show("Es sind keine Kacheln vorhanden!", "Anzeige nicht möglich")
        End If
    End Sub

    ''' <summary>
    ''' Reads the assembly information through My.Application.Info; any exception is shown in a
    ''' message box instead.
    ''' </summary>
    Private Sub MnInfoÜber(sender As Object, e As RoutedEventArgs)
        Try
            Dim Infotext As New StringBuilder
            Infotext.AppendLine("Verzeichnis: " & My.Application.Info.DirectoryPath)
            Infotext.AppendLine()
            Infotext.AppendLine("Beschreibung: " & My.Application.Info.Description)
            Infotext.AppendLine()
            Infotext.AppendLine(My.Application.Info.CompanyName)
            Infotext.AppendLine()
            Infotext.AppendLine("Version: " & My.Application.Info.Version.ToString())
            Infotext.AppendLine()
            Infotext.AppendLine(My.Application.Info.Copyright)
            MessageBox.Show(Infotext.ToString(), My.Application.Info.Title)

        Catch ex As Exception
            MessageBox.Show(ex.Message, CStr(Me.Content), MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' A value type, so reading KachelListe(i) yields a copy. Code that moves a tile builds a new
    ''' value and assigns it back to the list, as the magnet and both shift handlers do. lage
    ''' indexes koor and Füllfarbfeld and must be 0 to 23; xMitte and yMitte give the centre in
    ''' pattern units.
    ''' </summary>
    Public Structure Kachel
        Dim lage As Integer
        Dim xMitte As Double
        Dim yMitte As Double
    End Structure

End Class
