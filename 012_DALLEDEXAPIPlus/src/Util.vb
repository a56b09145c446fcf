#Region " Imports "

Imports System
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.CompilerServices
Imports System.Xml

#End Region

Public Class Util
#Region " Methods "

    ''' <summary>
    ''' Is the XML Element empty; no attributes or children
    ''' </summary>
    ''' <param name="node"></param>
    ''' <returns></returns>
    Public Shared Function IsEmptyXMLElement(ByVal node As XmlNode) As Boolean
        ' Only attributes make a node non-empty, at any depth. A text or comment node has no
        ' attribute collection, so reading its Count throws, the error is traced and True is
        ' returned; an element holding only text therefore counts as empty.
        Dim retval As Boolean = True

        Try
            If Not node Is Nothing Then
                If node.Attributes.Count > 0 Then
                    retval = False
                Else
                    For Each child As XmlNode In node.ChildNodes
                        If IsEmptyXMLElement(child) = False Then
                            retval = False
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return retval
    End Function

    Public Shared Function IsChangedCash(ByVal value1 As Nullable(Of Double), ByVal value2 As Nullable(Of Double), ByVal priceformat As PriceFormatType) As Boolean
        Dim retval As Boolean = False
        ' Nothing counts as 0 here, so Nothing against 0 is unchanged. The difference must
        ' strictly exceed the limit: 100.00 against 100.005 is unchanged and against 100.02 is
        ' changed. With TickSize1 the limit is a whole unit.
        Dim dbDiff As Double = Abs(value1.GetValueOrDefault - value2.GetValueOrDefault)
        Dim dbDiffMax As Double = 0.01
        If priceformat = PriceFormatType.TickSize1 Then
            dbDiffMax = 1
        End If
        If dbDiff > dbDiffMax Then
            retval = True
        End If

        Return retval
    End Function
    ''' <summary>
    ''' Nothing acts as zero unless both inputs are Nothing, in which case the sum is Nothing.
    ''' </summary>
    Public Shared Function SumNullable(ByVal value1 As Nullable(Of Double), ByVal value2 As Nullable(Of Double)) As Nullable(Of Double)
        Dim retval As Nullable(Of Double)
        If value1.HasValue AndAlso value2.HasValue Then
            retval = value1.Value + value2.Value
        ElseIf value1.HasValue Then
            retval = value1.Value
        ElseIf value2.HasValue Then
            retval = value2.Value
        Else
            retval = New Nullable(Of Double)
        End If

        Return retval
    End Function
    Public Shared Function SumNullable(ByVal value1 As Nullable(Of Decimal), ByVal value2 As Nullable(Of Decimal)) As Nullable(Of Decimal)
        Dim retval As Nullable(Of Decimal)
        If value1.HasValue AndAlso value2.HasValue Then
            retval = Decimal.Add(value1.Value, value2.Value)
        ElseIf value1.HasValue Then
            retval = value1.Value
        ElseIf value2.HasValue Then
            retval = value2.Value
        Else
            retval = New Nullable(Of Decimal)
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Converts a version string to a sortable numeric value
    ''' </summary>
    ''' <param name="pstrVersion">formatted as "v.vv.vvvv.vvvv"</param>
    ''' <returns></returns>
    Public Shared Function ConvertVersion(ByVal pstrVersion As String) As Double

        Dim astrVersion() As String
        Dim astrDefault() As String = New String() {"0", "0", "0"}

        astrVersion = Split(pstrVersion, ".")

        ' Only the first three parts count; a fourth is accepted but ignored, and any other part
        ' count gives 0.
        If (astrVersion.Length < 3 Or astrVersion.Length > 4) Then astrVersion = astrDefault

        ' Each part is padded to five digits and joined: 1.2.3 gives 000010000200003, that is
        ' 10000200003. Ordering holds only while each part stays below 100000. A non-numeric part
        ' makes Convert.ToInt32 throw, and nothing here catches it.
        Return Convert.ToDouble(CDec(Format(Convert.ToInt32(astrVersion(0)), "00000") &
                                     Format(Convert.ToInt32(astrVersion(1)), "00000") &
                                     Format(Convert.ToInt32(astrVersion(2)), "00000")))

    End Function


    ''' <summary>
    ''' Get the location to drop down a form
    ''' </summary>
    ''' <param name="popupcontrolscreenlocation"></param>
    ''' <param name="popupcontrolsize"></param>
    ''' <param name="popupform"></param>
    ''' <returns></returns>
    Public Shared Function GetPopupDesktopLocation(ByVal popupcontrolscreenlocation As Point,
                                                   ByVal popupcontrolsize As Size,
                                                   ByVal popupform As Form) As Point
        ' The popup's left edge is pulled inside the working area of the screen under the control.
        ' The popup opens below the control unless that would pass the working area's bottom; then
        ' its bottom edge meets the control's top. With bottom 1040, a control at Y 1000 that is
        ' 20 high, and a 200-high popup, 1220 exceeds 1040, so Y becomes 800. A Nothing form gives
        ' (0, 0).
        Dim retval As New Point(0, 0)
        Try
            If Not popupform Is Nothing Then
                Dim workingarea As Rectangle = Screen.GetWorkingArea(popupcontrolscreenlocation)

                ' set x
                Dim point As New Point(popupcontrolscreenlocation.X, popupcontrolscreenlocation.Y)
                If popupcontrolscreenlocation.X < workingarea.X Then
                    point.X = workingarea.X  ' move to left edge of screen
                ElseIf popupcontrolscreenlocation.X + popupform.Width > workingarea.Right Then
                    point.X = workingarea.Right - popupform.Width   ' move left to fit on screen
                End If

                ' set y
                If popupcontrolscreenlocation.Y + popupcontrolsize.Height + popupform.Height > workingarea.Bottom Then
                    ' popus goes below the bottom of the screen.  set bottom edge of popup at top edge of controlrectscreen
                    point.Offset(0, -popupform.Height)
                Else
                    point.Offset(0, popupcontrolsize.Height)
                End If

                retval = point
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("Draw::GetPopupDesktopLocation Error: {0}", ex)
        End Try

        Return retval
    End Function
    Public Shared Function GetPopupDesktopLocation(ByVal popupcontrolrectscreen As Rectangle, ByVal popupform As Form) As Point
        ' Same placement rule as the overload above, taking the control's screen position and
        ' height from one rectangle.
        Dim retval As New Point(0, 0)
        Try
            If Not popupform Is Nothing Then
                Dim workingarea As Rectangle = Screen.GetWorkingArea(popupcontrolrectscreen.Location)

                ' set x
                Dim point As New Point(popupcontrolrectscreen.Location.X, popupcontrolrectscreen.Location.Y)
                If popupcontrolrectscreen.Location.X < workingarea.X Then
                    point.X = workingarea.X  ' move to left edge of screen
                ElseIf popupcontrolrectscreen.Location.X + popupform.Width > workingarea.Right Then
                    point.X = workingarea.Right - popupform.Width   ' move left to fit on screen
                End If

                ' set y
                If popupcontrolrectscreen.Location.Y + popupcontrolrectscreen.Size.Height + popupform.Height > workingarea.Bottom Then
                    ' popus goes below the bottom of the screen.  set bottom edge of popup at top edge of controlrectscreen
                    point.Offset(0, -popupform.Height)
                Else
                    point.Offset(0, popupcontrolrectscreen.Size.Height)
                End If

                retval = point
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("Draw::GetPopupDesktopLocation Error: {0}", ex)
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Get the location to drop down a form; only accounts for non-nested controls
    ''' </summary>
    ''' <param name="popupbutton"></param>
    ''' <param name="popupform"></param>
    ''' <returns></returns>
    <Obsolete("GetPopupDesktopLocation2 which deals with nested controls as well.")>
    Public Shared Function GetPopupDesktopLocation(ByVal popupbutton As System.Windows.Forms.Control,
                                                   ByVal popupform As System.Windows.Forms.Form) As Point
        ' Same placement rule. A Nothing popupbutton makes PointToScreen throw, and (0, 0) is
        ' returned.
        Dim retval As New Point(0, 0)
        Try
            If Not popupform Is Nothing Then
                If Not popupform Is Nothing Then
                    Dim controlrectscreen As Point = popupbutton.PointToScreen(New Point(0, 0))
                    Dim workingarea As Rectangle = Screen.GetWorkingArea(controlrectscreen)

                    ' set x
                    Dim point As New Point(controlrectscreen.X, controlrectscreen.Y)
                    If controlrectscreen.X < workingarea.X Then
                        point.X = workingarea.X  ' move to left edge of screen
                    ElseIf controlrectscreen.X + popupform.Width > workingarea.Right Then
                        point.X = workingarea.Right - popupform.Width   ' move left to fit on screen
                    End If

                    ' set y
                    If controlrectscreen.Y + popupbutton.Height + popupform.Height > workingarea.Bottom Then
                        ' popus goes below the bottom of the screen.  set bottom edge of popup at top edge of controlrectscreen
                        point.Offset(0, -popupform.Height)
                    Else
                        point.Offset(0, popupbutton.Height)
                    End If

                    retval = point
                End If
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("Draw::GetPopupDesktopLocation Error: {0}", ex)
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Get the desktop location to drop down; deals with nested controls in windows forms
    ''' </summary>
    ''' <param name="popupbutton"></param>
    ''' <param name="popupform"></param>
    ''' <returns></returns>
    Public Shared Function GetPopupDesktopLocation2(ByVal popupbutton As System.Windows.Forms.Control,
                                                   ByVal popupform As System.Windows.Forms.Form) As Point
        ' Same placement rule, with the screen position taken from GetControlScreenLocation, so
        ' popupbutton must sit on a form.
        Dim retval As New Point(0, 0)
        Try
            If Not popupform Is Nothing Then
                If Not popupform Is Nothing Then
                    Dim controlscreenlocation As Point = GetControlScreenLocation(popupbutton)
                    Dim workingarea As Rectangle = Screen.GetWorkingArea(controlscreenlocation)

                    ' set x
                    If controlscreenlocation.X < workingarea.X Then
                        controlscreenlocation.X = workingarea.X  ' move to left edge of screen
                    ElseIf controlscreenlocation.X + popupform.Width > workingarea.Right Then
                        controlscreenlocation.X = workingarea.Right - popupform.Width   ' move left to fit on screen
                    End If

                    ' set y
                    If controlscreenlocation.Y + popupbutton.Height + popupform.Height > workingarea.Bottom Then
                        ' popus goes below the bottom of the screen.  set bottom edge of popup at top edge of controlrectscreen
                        controlscreenlocation.Offset(0, -popupform.Height)
                    Else
                        controlscreenlocation.Offset(0, popupbutton.Height)
                    End If

                    retval = controlscreenlocation
                End If
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("Draw::GetPopupDesktopLocation2 Error: {0}", ex)
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' The control must be non-null and on a form: FindForm and the border adjustment run
    ''' unconditionally, and nothing here catches their errors.
    ''' </summary>
    Public Shared Function GetControlScreenLocation(ByVal control As System.Windows.Forms.Control) As System.Drawing.Point
        Dim retval As Point
        Dim parentform As Form
        Dim borderfactor As Integer
        Dim borderoffset As Point

        ' Sums Location up the parent chain; the top-level form's Location is in screen
        ' coordinates, so the sum ends there.
        If Not control Is Nothing Then
            ' get offset from control to screen
            retval = control.Location
            Dim parent As Control = control.Parent
            Do While Not parent Is Nothing
                retval.Offset(parent.Location)
                parent = parent.Parent
            Loop
        End If

        ' get offset to compensate for any border, etc.
        parentform = control.FindForm
        borderfactor = 0
        If parentform.FormBorderStyle <> Windows.Forms.BorderStyle.None Then
            borderfactor = 8
        End If
        ' Adds the frame size left around the client area, less 8 on each axis when bordered: with
        ' Bounds 816×839 and client 800×800, the offset is (8, 31).
        borderoffset = New Point(parentform.Bounds.Width - parentform.ClientRectangle.Width - borderfactor,
                                 parentform.Bounds.Height - parentform.ClientRectangle.Height - borderfactor)
        retval.Offset(borderoffset)

        Return retval
    End Function

    ''' <summary>
    ''' Determine if screen location is valid; as of W7 user should be able to move windows apps into secondary screen and off of primary screen
    ''' </summary>
    ''' <param name="form"></param>
    ''' <param name="newlocation"></param>
    ''' <returns>bool: is the location on a screen</returns>
    Public Shared Function IsScreenLocationValid(ByVal form As Form, ByRef newlocation As Point) As Boolean
        ' Returns True only when at least one of the form's four 8×8 corner squares lies wholly
        ' inside some monitor's working area; newlocation then gets the current location. A
        ' Nothing or minimized form gives False and leaves newlocation unchanged.
        Dim retval As Boolean = False

        Try
            Dim formbordersize As Integer = 8

            If Not form Is Nothing AndAlso form.WindowState <> FormWindowState.Minimized Then
                ' get X, Y, width & height that must be visible (narowed to corners since forms may be moved and resized to exceptional extents)
                Dim onscreen As Boolean = False
                Dim rectimportant As New Rectangle(formbordersize, formbordersize, form.Width - (2 * formbordersize), form.Width - (2 * formbordersize))
                Dim listrectimportant As New List(Of Rectangle)
                listrectimportant.Add(New Rectangle(form.Location, New Size(formbordersize, formbordersize)))
                listrectimportant.Add(New Rectangle(form.Location.X + (form.Width - formbordersize), form.Location.Y, formbordersize, formbordersize))
                listrectimportant.Add(New Rectangle(form.Location.X, form.Location.Y + (form.Height - formbordersize), formbordersize, formbordersize))
                listrectimportant.Add(New Rectangle(form.Location.X + (form.Width - formbordersize), form.Location.Y + (form.Height - formbordersize), formbordersize, formbordersize))

                ' see if there is a monitor with a working area intersecting with the rectangle to display
                For Each monitor As Screen In Screen.AllScreens
                    For Each rect As Rectangle In listrectimportant
                        If monitor.WorkingArea.Contains(rect) Then
                            onscreen = True
                            Exit For
                        End If
                    Next
                    If onscreen Then
                        Exit For
                    End If
                Next

                ' Adjust the form location if it is not on the screen
                If Not onscreen Then
                    ' Off screen, the location is clamped so an 8-pixel strip stays within the
                    ' working area of the form's screen, and False is returned. With the area
                    ' spanning X 0 to 1920 and an 800-wide form, X −900 becomes −792 and X 2000
                    ' becomes 1912.
                    Dim workingarea As Rectangle = Screen.GetWorkingArea(CType(form, Control))
                    Dim newX As Integer = form.Location.X
                    Dim newY As Integer = form.Location.Y

                    If newX <= workingarea.Left Then
                        newX = Math.Max(newX, workingarea.Left - (form.Width - formbordersize))
                    Else
                        newX = Math.Min(newX, workingarea.Right - formbordersize)
                    End If
                    If newY <= workingarea.Top Then
                        newY = Math.Max(newY, workingarea.Top - (form.Height - formbordersize))
                    Else
                        newY = Math.Min(newY, workingarea.Bottom - formbordersize)
                    End If
                    newlocation = New Point(newX, newY)
                Else
                    newlocation = New Point(form.Location.X, form.Location.Y)
                    retval = True
                End If
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("Draw::IsScreenLocationValid Error: {0}", ex)
        End Try

        Return retval
    End Function

    Public Shared Function GetEnumAttributeDescription(EnumConstant As [Enum]) As String

        ' Combined flag values and undefined numbers have no matching field, so fi is Nothing and
        ' the function returns Nothing rather than a name.
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType.GetField(EnumConstant.ToString)

        If fi IsNot Nothing Then
            Dim attributes As ComponentModel.DescriptionAttribute() =
                TryCast(fi.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False), ComponentModel.DescriptionAttribute())
            If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
                ' Only the first DescriptionAttribute is used; without one, the member name is
                ' returned.
                GetEnumAttributeDescription = attributes(0).Description
            Else
                GetEnumAttributeDescription = EnumConstant.ToString
            End If
        End If
    End Function

    Public Shared Function GetVolumePriceDisplay(ByVal volume As Integer, ByVal price As String) As String
        Dim retval As String
        Dim sPad As String = New String(" "c, Settings.VolumePricePadding)
        ' show volume and price
        retval = String.Format($"{volume}{Settings.PaddedAmpersand}{price}")

        Return retval
    End Function


#End Region

End Class
