' Draws a script icon as a bitmap loaded from the application data folder, and answers bounds,
' hit, area and selection queries for it; the icon itself is passed into every call. The Image
' property reads the bitmap from disk afresh on each draw, bounds query and hit test, and each of
' those callers disposes it. Its path comes from AppDataPath, which reads a setting, expands
' %NAME% environment tokens and falls back to the application base directory. SelectMe and
' DeselectMe share one grip-point key built from the handler's Name, and both wrap their document
' changes in SuspendAE and ResumeAE.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    Public Class ISHGScriptIconDefaultHandler
        Inherits ISHGScriptIconHandlerBase

        ''' <summary>
        ''' Returns a new Image read from the file on every access, so the caller owns it. The
        ''' template is upper-cased before the token is replaced, so the match is on %APPPATH% while
        ''' AppDataPath keeps its own case; doubled backslashes are then collapsed and backslashes
        ''' turned into the platform separator.
        ''' </summary>
        Private ReadOnly Property Image As System.Drawing.Image
            Get
                Dim ApplicationpathName As String
                Dim ApplicationResourcePath As String

                ApplicationpathName = "%APPPath%\Graph\Symb.bmp"
                ApplicationResourcePath = ApplicationpathName.ToUpper().Replace("%APPPATH%", AppDataPath).Replace("\\", "\").Replace("\"c, IO.Path.DirectorySeparatorChar)
                Return System.Drawing.Image.FromFile(ApplicationResourcePath)

            End Get
        End Property

        Public Sub New(name As String, displayName As String)

            MyBase.New(name, displayName)

        End Sub

        ''' <summary>
        ''' Paints a half-transparent red fill (alpha 128) over the image area, then a 2-pixel red
        ''' frame grown by 2 on every side, e.g. a 16x16 image at (10,10) gets a 20x20 frame from
        ''' (8,8). Draw calls it before DrawImage, so the bitmap lands on top of the fill.
        ''' </summary>
        Private Sub DrawSelectionBorder(g As Graphics, basePoint As PointF, width As Single, height As Single)
            ' fill rectangle
            Using fillBrush As New SolidBrush(Color.FromArgb(128, 200, 0, 0))
                g.FillRectangle(fillBrush, basePoint.X, basePoint.Y, width, height)
            End Using
            ' draw sides
            Using sidePen As New Pen(Color.Red, 2)
                g.DrawRectangle(sidePen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
            End Using
        End Sub

        ''' <summary>
        ''' Reads the RKVView.Core.AppData setting and expands its environment tokens. An empty
        ''' result becomes BaseDirectory\AppData; a value with no colon is joined to the base
        ''' directory, so "Data" becomes BaseDirectory\Data, while "C:\Data" is kept as it is.
        ''' </summary>
        Private ReadOnly Property AppDataPath As String
            Get
                Dim AppData As String = PropertyService.Get(Of String)("RKVView.Core.AppData", "")
                AppData = ReplaceEnvironmentTokens(AppData)

                If AppData = String.Empty Then
                    AppData = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "AppData")
                End If
                If Not AppData.Contains(":") Then
                    AppData = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, AppData)
                End If

                Return AppData
            End Get
        End Property

        ''' <summary>
        ''' Replaces each %NAME% pair, leftmost first, with that environment variable's value until
        ''' no percent sign remains. A lone % makes Substring or Replace throw, and the catch ends
        ''' the loop, leaving the rest of the text unchanged.
        ''' </summary>
        Private Function ReplaceEnvironmentTokens(Path As String) As String
            While Path.Contains("%")
                Try
                    Dim EnvironmentToken As String = Path.Substring(Path.IndexOf("%"), Path.IndexOf("%", Path.IndexOf("%") + 1) - Path.IndexOf("%") + 1)
                    Dim EnvironmentTokenValue As String = Environ(EnvironmentToken.Replace("%", ""))

                    Path = Path.Replace(EnvironmentToken, EnvironmentTokenValue)
                Catch ex As Exception
                    Exit While
                End Try
            End While

            Return Path
        End Function

        ''' <summary>
        ''' Builds a rectangle of the icon's bounds size centred on icon.X/Y, with Bottom below the
        ''' point and Top above it: an icon at (10,20) with 4x6 bounds gives Left 8, Right 12,
        ''' Bottom 17 and Top 23. Empty bounds leave a zero-size rectangle at the point. A hit needs
        ''' a non-null intersection result with at least one entry.
        ''' </summary>
        Public Overrides Function AreaIntersects(area As TORTERIOPoint(), icon As ISHGScriptIcon) As Boolean
            Dim iconBounds As RectangleF

            iconBounds = icon.GetBounds()
            Dim pointRect As New TORTERIORectangle(icon.X, icon.Y, 0, 0)

            If iconBounds <> RectangleF.Empty Then
                pointRect.Left -= iconBounds.Width / 2
                pointRect.Bottom -= iconBounds.Height / 2

                pointRect.Right = pointRect.Left + iconBounds.Width
                pointRect.Top = pointRect.Bottom + iconBounds.Height
            End If
            Dim intersections = Math.Math.IntersectionAreaWithArea(area, pointRect.ToPointArray())

            Return intersections IsNot Nothing AndAlso intersections.Count > 0

        End Function

        ''' <summary>
        ''' Removes the grip key that SelectMe adds, then drops the icon from the document's
        ''' selection.
        ''' </summary>
        Public Overrides Sub DeselectMe(icon As ISHGScriptIcon)
            icon.Document.SuspendAE()
            icon.SetSelection(False)
            icon.Document.GripPoints.Remove(Name & "ICO_0")
            icon.Document.RemoveSelectedObject(icon)
            icon.Document.ResumeAE()
        End Sub

        Public Overrides Sub Draw(g As Graphics, icon As ISHGScriptIcon)
            If icon.Layer.Frozen Then
                Return
            End If

            Dim currentPoint As TORTERIOPoint = icon
            Dim currentAngle As Double = 0
            ' A non-identity matrix moves the anchor point and adds its RotateAngle, converted
            ' from degrees to radians.
            If icon.Matrix IsNot Nothing AndAlso Not icon.Matrix.IsIdentity() AndAlso currentPoint IsNot Nothing Then
                currentPoint = icon.Matrix.ConvertPoint(currentPoint)
                currentAngle += Math.Math.DegreeToRad(icon.Matrix.RotateAngle)
            End If
            Dim point1 As PointF

            point1 = icon.Document.TransformPoint(currentPoint)

            ' Fixed-screen icons skip the document transform and use their stored screen point.
            If icon.FixedScreen AndAlso icon.ScreenPoint IsNot Nothing Then
                point1 = icon.ScreenPoint.ToPointF
            End If

            ' rotate drawing direction
            Dim transformA As System.Drawing.Drawing2D.Matrix = g.Transform.Clone()
            Dim transformB As System.Drawing.Drawing2D.Matrix = g.Transform.Clone()
            ' Converts the radians back to degrees with the sign flipped and rotates about point1,
            ' the image's top-left corner: RotateAngle 90 gives currentAngle π/2 and
            ' RotateAt(-90).
            transformB.RotateAt(CSng(-360.0 * (currentAngle / (2.0 * System.Math.PI))), New PointF(point1.X, point1.Y))
            g.Transform = transformB

            Dim tmpImage As System.Drawing.Image

            Dim ShowImage As Boolean = True

            tmpImage = Image

            Dim width As Single, height As Single

            If tmpImage IsNot Nothing Then
                width = tmpImage.Width
                height = tmpImage.Height
            End If
            ' Images under 2 pixels wide or high are not drawn but are still disposed below. The
            ' pixel size is scaled by ScaleX and ScaleY only for a non-identity matrix.
            If width >= 2 AndAlso height >= 2 AndAlso tmpImage IsNot Nothing Then

                If icon.Matrix IsNot Nothing AndAlso Not icon.Matrix.IsIdentity() Then
                    height = height * icon.Matrix.ScaleY
                    width = width * icon.Matrix.ScaleX
                End If

                If icon.Selected Then
                    DrawSelectionBorder(g, point1, width, height)
                End If

                g.DrawImage(tmpImage, point1.X, point1.Y, width, height)

            End If
            If tmpImage IsNot Nothing Then
                tmpImage.Dispose()
            End If
            ' Puts back the transform saved before the rotation, so later drawing on g is not
            ' rotated.
            g.ResetTransform()
            g.Transform = transformA
        End Sub

        ''' <summary>
        ''' X and Y are the icon's document coordinates, while Width and Height are the image's
        ''' pixel size turned into document distances by TransformDist2d. With no document the
        ''' result is RectangleF.Empty; with no image the size stays zero.
        ''' </summary>
        Public Overrides Function GetBounds(icon As ISHGScriptIcon) As RectangleF
            Dim newRect As New RectangleF
            If icon.Document IsNot Nothing Then
                newRect.X = icon.X
                newRect.Y = icon.Y

                Dim img As System.Drawing.Image = Image
                If img IsNot Nothing Then
                    Dim w As Single = img.Width
                    Dim h As Single = img.Height
                    img.Dispose()

                    newRect.Width = icon.Document.TransformDist2d(New Point(0, 0), New Point(w, 0)).X
                    newRect.Height = icon.Document.TransformDist2d(New Point(0, 0), New Point(0, h)).Y

                End If

                Return newRect
            Else
                Return RectangleF.Empty
            End If
        End Function

        Public Overrides Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint, icon As ISHGScriptIcon)
            'nop
        End Sub

        ''' <summary>
        ''' Tests Point against an unscaled, unrotated box, edges included, whose top-left is the
        ''' icon's transformed point (or its fixed screen point) and whose size is the image's pixel
        ''' size. A base of (100,50) with a 16x16 image accepts X from 100 to 116 and Y from 50 to
        ''' 66.
        ''' </summary>
        Public Overrides Function PointInObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
            Dim img As System.Drawing.Image = Image
            If img Is Nothing Then
                Return False
            End If

            Dim basePoint As PointF
            Dim imageSize As Size

            basePoint = icon.Document.TransformPoint(icon)

            If icon.FixedScreen AndAlso icon.ScreenPoint IsNot Nothing Then
                basePoint = icon.ScreenPoint.ToPointF
            End If

            PointInObject = False

            If img IsNot Nothing Then
                imageSize = New Size(img.Width, img.Height)

                PointInObject = True

                Dim width As Single = img.Width
                Dim height As Single = img.Height

            End If
            img.Dispose()

            If PointInObject Then
                If Point.X >= basePoint.X AndAlso Point.X <= basePoint.X + imageSize.Width AndAlso
                                                Point.Y >= basePoint.Y AndAlso Point.Y <= basePoint.Y + imageSize.Height Then
                    PointInObject = True
                Else
                    PointInObject = False
                End If
            End If

        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Integer
            Return -1
        End Function

        Public Overrides Sub PopulateSnapPoint(Point As TORTERIOPoint, icon As ISHGScriptIcon)
            'nop
        End Sub

        Public Overrides Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)

            icon.Document.SuspendAE()

            ' Runs only while the grip key is absent; if the grip already exists, nothing is
            ' added, selected or notified.
            If icon.Document.GripPoints(Name & "ICO_0") Is Nothing Then

                ' The grip point is optional, but the icon is selected below either way.
                If icon.ShowGripPoints Then
                    'create one magnetic point

                    If icon.FixedScreen Then
                        ' Fixed-screen icons get their grip at the stored screen point, and the
                        ' grip is flagged FixedScreen; other icons get it at their document
                        ' position.
                        icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y), icon.Document, -1, CObj(icon), icon.IsReadonly), Name & "ICO_" & CStr(0))
                        CType(icon.Document.GripPoints(Name & "ICO_" & CStr(0)), ISHGGripPoint).FixedScreen = icon.FixedScreen
                    Else
                        icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.X, icon.Y), icon.Document, -1, CObj(icon), icon.IsReadonly), Name & "ICO_" & CStr(0))
                    End If
                End If
                icon.Document.Add2SelectedObject(icon, , MultiSelect)
                icon.SetSelection(True)
                icon.Document.NotifySelectionChangedSubscribers()
            End If

            icon.Document.ResumeAE()

        End Sub

    End Class

End Namespace
