' Holds the user settings for time activation: a time-entry switch, 12- or 24-hour display, a
' start hour and minute, a bracket size, a display style, and one Boolean exclude flag for each of
' 52 letters, A to Z and a to z. Each exclude setter also updates a four-slot history of letters,
' newest first, so setting a flag True pushes its letter and setting it False removes it.
' SetTimeBracketsExcluded works the other way round. It takes a four-letter list, makes it the
' history, and sets every exclude flag to match it through reflection, with a skip flag raised so
' those setter calls leave the history alone. GetTimeBracketsExcluded hands the history back, and
' the IConfigurable members supply the category, the name and a per-instance id.
Option Strict On
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel
Imports T4.T4MiniMkt

Namespace ContractWindow.Config
''' <summary>
''' The Configurable attribute supplies the title and description. Only the Exclude setters and
''' SetTimeBracketsExcluded change the letter history, and none of the time settings touch it.
''' </summary>
<Configurable("TimeActivation Config", "User configurable settings.")> Public Class TimeActivationConfig
    Implements IConfigurable


    ''' <summary>
    ''' The DefaultValue on each of the two Boolean settings matches its initializer, so a new
    ''' instance starts at the declared default.
    ''' </summary>
    <PropertyConfig("Time Entry"), UserLevel(), DefaultValue(False)>
    Property TimeEntry As Boolean = False
    <PropertyConfig("24hr Time"), UserLevel(), DefaultValue(True)>
    Property TwentyFourHrTime As Boolean = True
    ''' <summary>
    ''' The 0 to 23 range lives only in the attribute. The property does no clamping, so code that
    ''' assigns it directly can store any Integer, and the same holds for the minutes below with 0
    ''' to 59.
    ''' </summary>
    <PropertyConfig("Start Time Hours", DisplayDecimals:=0, MaxValue:=23, MinValue:=0), UserLevel(), DefaultValue(0)>
    Property StartTimeHours As Integer = 0
    <PropertyConfig("Start Time Minutes", DisplayDecimals:=0, MaxValue:=59, MinValue:=0), UserLevel(), DefaultValue(0)>
    Property StartTimeMinutes As Integer = 0
    ''' <summary>
    ''' The default is given as the text "1" and converted to the enum type by DefaultValue's type
    ''' conversion, while the initializer names HalfHour. The two agree only if HalfHour's
    ''' underlying value is 1, and the display setting below does the same with "0" and
    ''' OneMinByThirtyMin.
    ''' </summary>
    <PropertyConfig("Time Bracket"), UserLevel(), DefaultValue(GetType(TimeActivation.TimeBracketType), "1")>
    Property TimeBracket As TimeActivation.TimeBracketType = TimeActivation.TimeBracketType.HalfHour
    <PropertyConfig("Time Display"), UserLevel(), DefaultValue(GetType(TimeActivation.TimeStandardDisplayType), "0")>
    Property TimeStandardDisplay As TimeActivation.TimeStandardDisplayType = TimeActivation.TimeStandardDisplayType.OneMinByThirtyMin

    ''' <summary>
    ''' Backing fields for the 52 Exclude properties, one per letter, with the L-prefixed names
    ''' backing the lowercase letters. Only R, S, LO and LU start True, matching the
    ''' DefaultValue(True) attributes on their properties and the starting letters of mstrList, so a
    ''' new instance's flags and history agree.
    ''' </summary>
    Private mblnExclude_A As Boolean = False
    Private mblnExclude_B As Boolean = False
    Private mblnExclude_C As Boolean = False
    Private mblnExclude_D As Boolean = False
    Private mblnExclude_E As Boolean = False
    Private mblnExclude_F As Boolean = False
    Private mblnExclude_G As Boolean = False
    Private mblnExclude_H As Boolean = False
    Private mblnExclude_I As Boolean = False
    Private mblnExclude_J As Boolean = False
    Private mblnExclude_K As Boolean = False
    Private mblnExclude_L As Boolean = False
    Private mblnExclude_M As Boolean = False
    Private mblnExclude_N As Boolean = False
    Private mblnExclude_O As Boolean = False
    Private mblnExclude_P As Boolean = False
    Private mblnExclude_Q As Boolean = False
    Private mblnExclude_R As Boolean = True
    Private mblnExclude_S As Boolean = True
    Private mblnExclude_T As Boolean = False
    Private mblnExclude_U As Boolean = False
    Private mblnExclude_V As Boolean = False
    Private mblnExclude_W As Boolean = False
    Private mblnExclude_X As Boolean = False
    Private mblnExclude_Y As Boolean = False
    Private mblnExclude_Z As Boolean = False
    Private mblnExclude_LA As Boolean = False
    Private mblnExclude_LB As Boolean = False
    Private mblnExclude_LC As Boolean = False
    Private mblnExclude_LD As Boolean = False
    Private mblnExclude_LE As Boolean = False
    Private mblnExclude_LF As Boolean = False
    Private mblnExclude_LG As Boolean = False
    Private mblnExclude_LH As Boolean = False
    Private mblnExclude_LI As Boolean = False
    Private mblnExclude_LJ As Boolean = False
    Private mblnExclude_LK As Boolean = False
    Private mblnExclude_LL As Boolean = False
    Private mblnExclude_LM As Boolean = False
    Private mblnExclude_LN As Boolean = False
    Private mblnExclude_LO As Boolean = True
    Private mblnExclude_LP As Boolean = False
    Private mblnExclude_LQ As Boolean = False
    Private mblnExclude_LR As Boolean = False
    Private mblnExclude_LS As Boolean = False
    Private mblnExclude_LT As Boolean = False
    Private mblnExclude_LU As Boolean = True
    Private mblnExclude_LV As Boolean = False
    Private mblnExclude_LW As Boolean = False
    Private mblnExclude_LX As Boolean = False
    Private mblnExclude_LY As Boolean = False
    Private mblnExclude_LZ As Boolean = False
    ''' <summary>
    ''' History of the last four excluded letters, with slot 0 newest and slot 3 oldest. Pushes and
    ''' removals inside this class keep its length at four, and a letter can sit in more than one
    ''' slot: pushing R onto {R, S, o, u} gives {R, R, S, o}.
    ''' </summary>
    Private mstrList As String() = {"R", "S", "o", "u"}
    ''' <summary>
    ''' Raised only while SetTimeBracketsExcluded runs, so the setters it calls through reflection
    ''' neither push nor remove letters while the history is being replaced.
    ''' </summary>
    Private mblnSkip As Boolean = False

    ''' <summary>
    ''' Every Exclude property follows this pattern. The attribute's display name is the letter,
    ''' CustomGroup puts it in the Exclude group, and the setter both stores the flag and passes the
    ''' same letter to SetValue.
    ''' </summary>
    <PropertyConfig("A", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_A As Boolean
        Get
            Return mblnExclude_A
        End Get
        Set(value As Boolean)
            mblnExclude_A = value
            ' Setting True pushes the letter. Setting False takes the letter out of the history.
            SetValue("A", value)
        End Set
    End Property

    <PropertyConfig("B", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_B As Boolean
        Get
            Return mblnExclude_B
        End Get
        Set(value As Boolean)
            ' SetValue reads only mstrList and mblnSkip and never the flag fields. Calling it
            ' before storing the field, or after it as Exclude_A does, gives the same result.
            SetValue("B", value)
            mblnExclude_B = value
        End Set
    End Property

    <PropertyConfig("C", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_C As Boolean
        Get
            Return mblnExclude_C
        End Get
        Set(value As Boolean)
            SetValue("C", value)
            mblnExclude_C = value
        End Set
    End Property

    <PropertyConfig("D", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_D As Boolean
        Get
            Return mblnExclude_D
        End Get
        Set(value As Boolean)
            SetValue("D", value)
            mblnExclude_D = value
        End Set
    End Property

    <PropertyConfig("E", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_E As Boolean
        Get
            Return mblnExclude_E
        End Get
        Set(value As Boolean)
            SetValue("E", value)
            mblnExclude_E = value
        End Set
    End Property


    <PropertyConfig("F", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_F As Boolean
        Get
            Return mblnExclude_F
        End Get
        Set(value As Boolean)
            SetValue("F", value)
            mblnExclude_F = value
        End Set
    End Property


    <PropertyConfig("G", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_G As Boolean
        Get
            Return mblnExclude_G
        End Get
        Set(value As Boolean)
            SetValue("G", value)
            mblnExclude_G = value
        End Set
    End Property


    <PropertyConfig("H", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_H As Boolean
        Get
            Return mblnExclude_H
        End Get
        Set(value As Boolean)
            SetValue("H", value)
            mblnExclude_H = value
        End Set
    End Property


    <PropertyConfig("I", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_I As Boolean
        Get
            Return mblnExclude_I
        End Get
        Set(value As Boolean)
            SetValue("I", value)
            mblnExclude_I = value
        End Set
    End Property


    <PropertyConfig("J", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_J As Boolean
        Get
            Return mblnExclude_J
        End Get
        Set(value As Boolean)
            SetValue("J", value)
            mblnExclude_J = value
        End Set
    End Property


    <PropertyConfig("K", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_K As Boolean
        Get
            Return mblnExclude_K
        End Get
        Set(value As Boolean)
            SetValue("K", value)
            mblnExclude_K = value
        End Set
    End Property


    ''' <summary>
    ''' Exclude_L is nine characters long, so SetTimeBracketsExcluded treats it as an uppercase
    ''' letter and not as one of the ten-character lowercase properties such as Exclude_LA.
    ''' </summary>
    <PropertyConfig("L", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_L As Boolean
        Get
            Return mblnExclude_L
        End Get
        Set(value As Boolean)
            SetValue("L", value)
            mblnExclude_L = value
        End Set
    End Property


    <PropertyConfig("M", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_M As Boolean
        Get
            Return mblnExclude_M
        End Get
        Set(value As Boolean)
            SetValue("M", value)
            mblnExclude_M = value
        End Set
    End Property


    <PropertyConfig("N", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_N As Boolean
        Get
            Return mblnExclude_N
        End Get
        Set(value As Boolean)
            SetValue("N", value)
            mblnExclude_N = value
        End Set
    End Property

    <PropertyConfig("O", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_O As Boolean
        Get
            Return mblnExclude_O
        End Get
        Set(value As Boolean)
            SetValue("O", value)
            mblnExclude_O = value
        End Set
    End Property

    <PropertyConfig("P", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_P As Boolean
        Get
            Return mblnExclude_P
        End Get
        Set(value As Boolean)
            SetValue("P", value)
            mblnExclude_P = value
        End Set
    End Property


    <PropertyConfig("Q", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_Q As Boolean
        Get
            Return mblnExclude_Q
        End Get
        Set(value As Boolean)
            SetValue("Q", value)
            mblnExclude_Q = value
        End Set
    End Property

    ''' <summary>
    ''' R and S default to True, and both are in the starting history at slots 0 and 1.
    ''' </summary>
    <PropertyConfig("R", CustomGroup:="Exclude"), UserLevel(), DefaultValue(True)>
    Public Property Exclude_R As Boolean
        Get
            Return mblnExclude_R
        End Get
        Set(value As Boolean)
            SetValue("R", value)
            mblnExclude_R = value
        End Set
    End Property


    <PropertyConfig("S", CustomGroup:="Exclude"), UserLevel(), DefaultValue(True)>
    Public Property Exclude_S As Boolean
        Get
            Return mblnExclude_S
        End Get
        Set(value As Boolean)
            SetValue("S", value)
            mblnExclude_S = value
        End Set
    End Property

    <PropertyConfig("T", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_T As Boolean
        Get
            Return mblnExclude_T
        End Get
        Set(value As Boolean)
            SetValue("T", value)
            mblnExclude_T = value
        End Set
    End Property


    <PropertyConfig("U", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_U As Boolean
        Get
            Return mblnExclude_U
        End Get
        Set(value As Boolean)
            SetValue("U", value)
            mblnExclude_U = value
        End Set
    End Property


    <PropertyConfig("V", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_V As Boolean
        Get
            Return mblnExclude_V
        End Get
        Set(value As Boolean)
            SetValue("V", value)
            mblnExclude_V = value
        End Set
    End Property


    <PropertyConfig("W", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_W As Boolean
        Get
            Return mblnExclude_W
        End Get
        Set(value As Boolean)
            SetValue("W", value)
            mblnExclude_W = value
        End Set
    End Property


    <PropertyConfig("X", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_X As Boolean
        Get
            Return mblnExclude_X
        End Get
        Set(value As Boolean)
            SetValue("X", value)
            mblnExclude_X = value
        End Set
    End Property


    <PropertyConfig("Y", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_Y As Boolean
        Get
            Return mblnExclude_Y
        End Get
        Set(value As Boolean)
            SetValue("Y", value)
            mblnExclude_Y = value
        End Set
    End Property

    <PropertyConfig("Z", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_Z As Boolean
        Get
            Return mblnExclude_Z
        End Get
        Set(value As Boolean)
            SetValue("Z", value)
            mblnExclude_Z = value
        End Set
    End Property

    ''' <summary>
    ''' From here on the letters are lowercase. The property name carries an L prefix, but the
    ''' display name and the letter sent to SetValue are the lowercase letter itself, and that
    ''' letter is what the history stores.
    ''' </summary>
    <PropertyConfig("a", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LA As Boolean
        Get
            Return mblnExclude_LA
        End Get
        Set(value As Boolean)
            SetValue("a", value)
            mblnExclude_LA = value
        End Set
    End Property

    <PropertyConfig("b", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LB As Boolean
        Get
            Return mblnExclude_LB
        End Get
        Set(value As Boolean)
            SetValue("b", value)
            mblnExclude_LB = value
        End Set
    End Property

    <PropertyConfig("c", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LC As Boolean
        Get
            Return mblnExclude_LC
        End Get
        Set(value As Boolean)
            SetValue("c", value)
            mblnExclude_LC = value
        End Set
    End Property


    <PropertyConfig("d", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LD As Boolean
        Get
            Return mblnExclude_LD
        End Get
        Set(value As Boolean)
            SetValue("d", value)
            mblnExclude_LD = value
        End Set
    End Property


    <PropertyConfig("e", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LE As Boolean
        Get
            Return mblnExclude_LE
        End Get
        Set(value As Boolean)
            SetValue("e", value)
            mblnExclude_LE = value
        End Set
    End Property

    <PropertyConfig("f", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LF As Boolean
        Get
            Return mblnExclude_LF
        End Get
        Set(value As Boolean)
            SetValue("f", value)
            mblnExclude_LF = value
        End Set
    End Property

    <PropertyConfig("g", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LG As Boolean
        Get
            Return mblnExclude_LG
        End Get
        Set(value As Boolean)
            SetValue("g", value)
            mblnExclude_LG = value
        End Set
    End Property

    <PropertyConfig("h", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LH As Boolean
        Get
            Return mblnExclude_LH
        End Get
        Set(value As Boolean)
            SetValue("h", value)
            mblnExclude_LH = value
        End Set
    End Property

    <PropertyConfig("i", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LI As Boolean
        Get
            Return mblnExclude_LI
        End Get
        Set(value As Boolean)
            SetValue("i", value)
            mblnExclude_LI = value
        End Set
    End Property


    <PropertyConfig("j", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LJ As Boolean
        Get
            Return mblnExclude_LJ
        End Get
        Set(value As Boolean)
            SetValue("j", value)
            mblnExclude_LJ = value
        End Set
    End Property


    <PropertyConfig("k", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LK As Boolean
        Get
            Return mblnExclude_LK
        End Get
        Set(value As Boolean)
            SetValue("k", value)
            mblnExclude_LK = value
        End Set
    End Property


    <PropertyConfig("l", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LL As Boolean
        Get
            Return mblnExclude_LL
        End Get
        Set(value As Boolean)
            SetValue("l", value)
            mblnExclude_LL = value
        End Set
    End Property


    <PropertyConfig("m", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LM As Boolean
        Get
            Return mblnExclude_LM
        End Get
        Set(value As Boolean)
            SetValue("m", value)
            mblnExclude_LM = value
        End Set
    End Property


    <PropertyConfig("n", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LN As Boolean
        Get
            Return mblnExclude_LN
        End Get
        Set(value As Boolean)
            SetValue("n", value)
            mblnExclude_LN = value
        End Set
    End Property

    ''' <summary>
    ''' o defaults to True and sits in slot 2 of the starting history.
    ''' </summary>
    <PropertyConfig("o", CustomGroup:="Exclude"), UserLevel(), DefaultValue(True)>
    Public Property Exclude_LO As Boolean
        Get
            Return mblnExclude_LO
        End Get
        Set(value As Boolean)
            SetValue("o", value)
            mblnExclude_LO = value
        End Set
    End Property

    <PropertyConfig("p", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LP As Boolean
        Get
            Return mblnExclude_LP
        End Get
        Set(value As Boolean)
            SetValue("p", value)
            mblnExclude_LP = value
        End Set
    End Property


    <PropertyConfig("q", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LQ As Boolean
        Get
            Return mblnExclude_LQ
        End Get
        Set(value As Boolean)
            SetValue("q", value)
            mblnExclude_LQ = value
        End Set
    End Property

    <PropertyConfig("r", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LR As Boolean
        Get
            Return mblnExclude_LR
        End Get
        Set(value As Boolean)
            SetValue("r", value)
            mblnExclude_LR = value
        End Set
    End Property


    <PropertyConfig("s", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LS As Boolean
        Get
            Return mblnExclude_LS
        End Get
        Set(value As Boolean)
            SetValue("s", value)
            mblnExclude_LS = value
        End Set
    End Property

    <PropertyConfig("t", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LT As Boolean
        Get
            Return mblnExclude_LT
        End Get
        Set(value As Boolean)
            SetValue("t", value)
            mblnExclude_LT = value
        End Set
    End Property


    ''' <summary>
    ''' u defaults to True and starts in slot 3, so it is the first letter dropped by the next push.
    ''' </summary>
    <PropertyConfig("u", CustomGroup:="Exclude"), UserLevel(), DefaultValue(True)>
    Public Property Exclude_LU As Boolean
        Get
            Return mblnExclude_LU
        End Get
        Set(value As Boolean)
            SetValue("u", value)
            mblnExclude_LU = value
        End Set
    End Property


    <PropertyConfig("v", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LV As Boolean
        Get
            Return mblnExclude_LV
        End Get
        Set(value As Boolean)
            SetValue("v", value)
            mblnExclude_LV = value
        End Set
    End Property


    <PropertyConfig("w", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LW As Boolean
        Get
            Return mblnExclude_LW
        End Get
        Set(value As Boolean)
            SetValue("w", value)
            mblnExclude_LW = value
        End Set
    End Property


    <PropertyConfig("x", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LX As Boolean
        Get
            Return mblnExclude_LX
        End Get
        Set(value As Boolean)
            SetValue("x", value)
            mblnExclude_LX = value
        End Set
    End Property


    <PropertyConfig("y", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LY As Boolean
        Get
            Return mblnExclude_LY
        End Get
        Set(value As Boolean)
            SetValue("y", value)
            mblnExclude_LY = value
        End Set
    End Property

    ''' <summary>
    ''' Last of the 52 exclude flags. SetTimeBracketsExcluded reaches all of them through reflection
    ''' and never by name, so the naming pattern is what ties a property to its letter there.
    ''' </summary>
    <PropertyConfig("z", CustomGroup:="Exclude"), UserLevel(), DefaultValue(False)>
    Public Property Exclude_LZ As Boolean
        Get
            Return mblnExclude_LZ
        End Get
        Set(value As Boolean)
            SetValue("z", value)
            mblnExclude_LZ = value
        End Set
    End Property


    ''' <summary>
    ''' Pushes a letter onto the front of the history unless mblnSkip is set. Starting from {R, S,
    ''' o, u}, pushing A gives {A, R, S, o}. This method changes only the history, and the flag of
    ''' the letter that falls off the end is not touched.
    ''' </summary>
    Private Sub SetValue(value As String)
        If mblnSkip = False Then
            ' Slots are copied from the back toward the front so that each one is read before it
            ' is overwritten. Going front to back would fill slots 1 to 3 with the old slot 0.
            mstrList(3) = mstrList(2)
            mstrList(2) = mstrList(1)
            mstrList(1) = mstrList(0)
            mstrList(0) = value
        End If
    End Sub

    ''' <summary>
    ''' Pushes the letter when its bracket becomes True. When it becomes False, the letter is taken
    ''' out of the history and the freed slots repeat the oldest letter that remains.
    ''' </summary>
    Private Sub SetValue(value As String, excluded As Boolean)
        ' The True path delegates to the push, which checks mblnSkip itself, and the False path
        ' checks mblnSkip here. Both paths are therefore held off during SetTimeBracketsExcluded.
        If excluded Then
            SetValue(value)
        ElseIf mblnSkip = False Then
            ' FindAll keeps the order of the remaining slots and drops every copy of the letter,
            ' so a letter that was pushed twice is removed in one call.
            Dim kept As String() = Array.FindAll(mstrList, Function(s) s <> value)
            ' If every slot held this letter, nothing remains and the history is left unchanged
            ' rather than emptied. If the letter was not in the history at all, kept holds all
            ' four entries and the loop rewrites them in place.
            If kept.Length > 0 Then
                For i As Integer = 0 To 3
                    ' Remaining letters move up to the front and the freed tail repeats the last
                    ' one kept. From {R, S, o, u}, removing S leaves {R, o, u}, and i = 3 reads
                    ' kept(Math.Min(3, 2)) = u, giving {R, o, u, u}.
                    mstrList(i) = kept(Math.Min(i, kept.Length - 1))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the history with the given four letters and sets each Exclude flag to True if its
    ''' letter is in the list and to False otherwise. With {R, S, o, u} that sets Exclude_R,
    ''' Exclude_S, Exclude_LO and Exclude_LU to True and the other 48 to False.
    ''' </summary>
    Public Sub SetTimeBracketsExcluded(list As String())
        ' A null list, or one of any length other than four, is ignored entirely, and neither the
        ' history nor any flag changes.
        If list Is Nothing OrElse list.Length <> 4 Then Exit Sub

        ' Must be raised before the reflection loop. Each PropertyInfo.SetValue call runs the
        ' property's setter, which would otherwise push or remove letters and scramble the list
        ' just stored.
        mblnSkip = True
        ' Array assignment stores the caller's array itself, so later pushes and removals write
        ' into that same array.
        mstrList = list

        ' GetProperties returns every public property, so the time settings and the IConfigurable
        ' members come through as well. They match neither name test below, so value stays Nothing
        ' and they are skipped.
        Dim properties As Reflection.PropertyInfo() = Me.GetType().GetProperties()

        For Each p In properties
            Dim value As Boolean? = Nothing
            ' Lowercase letters are named Exclude_L plus one letter, ten characters in all. The
            ' length test keeps out Exclude_L, which has nine characters and belongs to the
            ' uppercase branch.
            If p.Name.StartsWith("Exclude_L") AndAlso p.Name.Length = 10 Then
                value = False
                For Each s In list
                    ' Lowercasing the name turns Exclude_LA into exclude_la, so a lowercase entry
                    ' such as a matches it. The comparison is case-sensitive, so an uppercase A
                    ' does not match.
                    If p.Name.ToLower.EndsWith(s) Then
                        value = True
                        Exit For
                    End If
                Next
            ElseIf p.Name.StartsWith("Exclude_") Then
                ' For uppercase letters the name is compared as it stands, so Exclude_A matches A
                ' but not a.
                value = False
                For Each s In list
                    If p.Name.EndsWith(s) Then
                        value = True
                        Exit For
                    End If
                Next
            End If
            ' Only Exclude properties get a value, and every one of them is set, False included.
            ' Flags left True by earlier calls are cleared this way.
            If value IsNot Nothing Then
                p.SetValue(Me, value.Value)
            End If
        Next
        ' Lowered again so that later setter calls update the history as usual.
        mblnSkip = False
    End Sub

    ''' <summary>
    ''' Returns the history array itself, newest letter first, so changes the caller makes to it
    ''' show up in this object.
    ''' </summary>
    Public Function GetTimeBracketsExcluded() As String()
        Return mstrList
    End Function

    ''' <summary>
    ''' Category and ObjectName both return the same fixed text.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Time Activation"
        End Get
    End Property

    ''' <summary>
    ''' Returns False for every property name, treating no name differently.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    ''' <summary>
    ''' Returns True for every property name.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' A new Guid is made for each instance, so ObjectId differs between instances and between runs
    ''' and is not taken from any setting.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Time Activation"
        End Get
    End Property
End Class
End Namespace
