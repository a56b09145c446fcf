' Holds the number-pad settings: ten custom quantities, the pad type, a three-part pad
' instruction, orientation and several flags. They are read from and written to XML attributes
' through the shared GetAttribute and SaveAttribute helpers. SaveSettings writes a value only when
' it differs from its default. LoadSettings supplies those same defaults when an attribute is
' missing, so a node written by one is read correctly by the other. PadCustomValues joins the ten
' quantity properties into one ordered string array, which is how they travel to and from XML. The
' IConfigurable members expose the object to the configuration UI under a fixed category and name.
Imports DALLEDEX.APIPlus
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings
    <DALLEDEX.T4Grid.Configuration.Configurable("Nun Picker Settings")> _
    Public Class NumPickerSettings : Implements ISettings, IConfigurable

#Region "Members"

        ''' <summary>
        ''' The default pad instruction text is split here so the next field can build its three
        ''' elements; SaveSettings compares against the same "0,1,1" text when deciding whether to
        ''' write the attribute.
        ''' </summary>
        Private mstrPadInstruction As String() = Split("0,1,1", ",")
        ''' <summary>
        ''' Each string element is converted implicitly to PadInstructionType.
        ''' PadInstructionTypeEqual and PadInstructionToString read indexes 0 to 2, so this array,
        ''' and any array assigned through PadInstruction, needs at least three elements.
        ''' </summary>
        Private mePadInstruction As PadInstructionType() = {mstrPadInstruction(0), mstrPadInstruction(1), mstrPadInstruction(2)}

        Public Pad As PadType = PadType.First_Tab_Values
        Public FixedSizeIndex As Integer = 0
        Public AutoSelect As Boolean = True
        ''' <summary>
        ''' A new GUID is made for every instance and is never saved, so ObjectId differs between
        ''' instances and between runs.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString
#End Region

#Region "Constructors & Initialization"

        ''' <summary>
        ''' Read back through PadCustomValues, these ten defaults give exactly
        ''' "0,12,20,40,6,8,10,1,2,4", the text SaveSettings treats as the default. Changing a
        ''' default here means changing that text too.
        ''' </summary>
        Public Sub New()
            Quantity1 = 0
            Quantity2 = 1
            Quantity3 = 2
            Quantity4 = 4
            Quantity5 = 6
            Quantity6 = 8
            Quantity7 = 10
            Quantity8 = 12
            Quantity9 = 20
            Quantity10 = 40
            PadOrientation = PadOrientationType.Left
            RightClickSubtract = False
            ShowVolumeBar = True
        End Sub
#End Region

#Region "Properties"

        ''' <summary>
        ''' The 0 to 99999 range goes only to the configuration editor; values arriving through
        ''' PadCustomValues or LoadSettings are not clamped by this class.
        ''' </summary>
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 1", "<h4>Quantity 1</h4><hr><p>The first custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity1() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 2", "<h4>Quantity 2</h4><hr><p>The second custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity2() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 3", "<h4>Quantity 3</h4><hr><p>The third custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity3() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 4", "<h4>Quantity 4</h4><hr><p>The forth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity4() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 5", "<h4>Quantity 5</h4><hr><p>The fifth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity5() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 6", "<h4>Quantity 6</h4><hr><p>The sixth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity6() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 7", "<h4>Quantity 7</h4><hr><p>The seventh custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity7() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 8", "<h4>Quantity 8</h4><hr><p>The eighth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity8() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 9", "<h4>Quantity 9</h4><hr><p>The ninth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity9() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quantity 10", "<h4>Quantity 10</h4><hr><p>The tenth custom quantity.</p>", MinValue:=CDec(0), MaxValue:=CDec(99999), DisplayDecimals:=0, ValueIncrement:=CDec(1), CustomEditor:="CommitOnlyNumSpin")> _
        Public Property Quantity10() As Integer

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Orientation", "<h4>Orientation</h4><hr><p>Whether the clear button is on the left or the right.</p>")> _
        Public Property PadOrientation() As PadOrientationType

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Right Click Subtract", "<h4>Right Click Subtract</h4><hr><p>Whether or not right click subtract is enabled.</p>")> _
        Public Property RightClickSubtract() As Boolean

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Price Prompt Volume Bar", "<h4>Show the Volume Bar on Price Prompt</h4><hr><p>Whether or not volume bar is enabled on price propmt.</p>")> _
        Public Property ShowVolumeBar() As Boolean

        ''' <summary>
        ''' The array is not in property order: index 0 is Quantity1, 1 to 3 are Quantity8 to
        ''' Quantity10, 4 to 6 are Quantity5 to Quantity7, and 7 to 9 are Quantity2 to Quantity4.
        ''' Getter and setter use the same mapping, so a saved value returns to the same property on
        ''' load.
        ''' </summary>
        Public Property PadCustomValues() As String()
            Get
                Dim strCustomValues() As String = _
                  {Quantity1.ToString, Quantity8.ToString, Quantity9.ToString, Quantity10.ToString, _
                  Quantity5.ToString, Quantity6.ToString, Quantity7.ToString, Quantity2.ToString, _
                  Quantity3.ToString, Quantity4.ToString}
                Return strCustomValues
            End Get
            Set(ByVal value As String())
                ' Nothing, or any length other than ten, is ignored and leaves every quantity
                ' unchanged.
                If Not IsNothing(value) AndAlso value.Length = 10 Then
                    ' Each property is passed ByRef and copied back, and TryParse writes 0 when it
                    ' fails, so an entry such as "abc" resets its quantity to 0 rather than
                    ' keeping the old value.
                    Int32.TryParse(value(0), Quantity1)
                    Int32.TryParse(value(1), Quantity8)
                    Int32.TryParse(value(2), Quantity9)
                    Int32.TryParse(value(3), Quantity10)
                    Int32.TryParse(value(4), Quantity5)
                    Int32.TryParse(value(5), Quantity6)
                    Int32.TryParse(value(6), Quantity7)
                    Int32.TryParse(value(7), Quantity2)
                    Int32.TryParse(value(8), Quantity3)
                    Int32.TryParse(value(9), Quantity4)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Compares indexes 0 to 2 and stops at the first difference; an argument shorter than
        ''' three elements throws IndexOutOfRangeException.
        ''' </summary>
        Public Function PadInstructionTypeEqual(ByVal pePadInstructionType As PadInstructionType()) As Boolean
            Dim blnIsEqual As Boolean = True
            For idx As Integer = 0 To 2
                If pePadInstructionType(idx) <> mePadInstruction(idx) Then
                    blnIsEqual = False
                    Exit For
                End If
            Next
            Return blnIsEqual
        End Function

        ''' <summary>
        ''' The setter keeps the caller's array object itself, so later changes the caller makes to
        ''' that array show up here.
        ''' </summary>
        Public Property PadInstruction() As PadInstructionType()
            Get
                Return mePadInstruction
            End Get
            Set(ByVal peValue As PadInstructionType())
                mePadInstruction = peValue
            End Set
        End Property

        ''' <summary>
        ''' Only text with exactly three comma-separated parts is converted; any other count returns
        ''' three zero values. Each part goes through CInt, so "2,0,1" gives {2,0,1}, while a
        ''' non-numeric part throws, which LoadSettings catches.
        ''' </summary>
        Private Function StringToPadInstruction(ByVal pstrPadInstruction As String) As PadInstructionType()

            Dim strBuySellInstruction() As String = Split(pstrPadInstruction, ",")
            Dim peBuySellInstructionType(0 To 2) As PadInstructionType

            If Not IsNothing(strBuySellInstruction) AndAlso _
            UBound(strBuySellInstruction) = 2 Then
                For idx As Integer = 0 To 2
                    peBuySellInstructionType(idx) = CInt(strBuySellInstruction(idx))
                Next
            End If
            Return peBuySellInstructionType
        End Function

        ''' <summary>
        ''' The result array is sized from the argument's upper bound but filled only at indexes 0
        ''' to 2; the default {0,1,1} gives "0,1,1".
        ''' </summary>
        Private Function PadInstructionToString(ByVal pstrPadInstructionType As PadInstructionType()) As String
            Dim strPadInstructions(UBound(pstrPadInstructionType)) As String
            For idx As Integer = 0 To 2
                strPadInstructions(idx) = CStr(pstrPadInstructionType(idx))
            Next
            Return Join(strPadInstructions, ",")
        End Function

#End Region

#Region "Functions & Subs"

        '   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        '   Name:   LoadSettings
        '   Desc:   Loads the desired settings from the given node.
        '   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings

            ' All attributes are read in order inside one Try. A conversion failure, such as a
            ' non-numeric FixedSizeIndex, stops the load at that point, leaves every later setting
            ' at its previous value, and only writes a trace message.
            Try
                'Pad
                Pad = CType(GetAttribute(poNode, "PadType", (0).ToString), PadType)
                'Pad Instruction
                Dim strPadInstruction As String = GetAttribute(poNode, "PadInstruction", "")
                ' When this attribute is absent or empty, PadInstruction keeps its current value
                ' instead of being reset to the default.
                If strPadInstruction <> "" Then
                    PadInstruction = StringToPadInstruction(strPadInstruction)
                End If
                'Custom Values
                Dim strCustomValues As String = GetAttribute(poNode, "CustomValues", "")
                ' Custom values are applied only when the text splits into exactly ten parts
                ' (upper bound 9); otherwise the current quantities stay.
                Dim strValues() As String = Split(strCustomValues, ",")
                If Not IsNothing(strValues) AndAlso _
                  UBound(strValues) = 9 Then
                    PadCustomValues = strValues
                End If
                ' These fallback texts match the values SaveSettings leaves out, so an omitted
                ' attribute restores that default.
                FixedSizeIndex = CInt(GetAttribute(poNode, "FixedSizeIndex", "0"))
                PadOrientation = CType(GetAttribute(poNode, "PadOrientation", (0).ToString), PadOrientationType)
                RightClickSubtract = CBool(GetAttribute(poNode, "RCS", CStr(False)))
                AutoSelect = CBool(GetAttribute(poNode, "AS", CStr(True)))
                ShowVolumeBar = CBool(GetAttribute(poNode, "SVB", CStr(True)))
            Catch ex As Exception
                Trace.WriteLine("NumPickerSettings::LoadSettings Error:  " & ex.ToString, "Error")
            End Try
        End Sub

        '       ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        '       Name:   SaveSettings
        '       Desc:   Saves the settings that differ from the defaults to the given node.
        '       ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings

            ' Each attribute is written only when its value differs from the default that
            ' LoadSettings falls back to. Because one Try covers all the writes, a failure skips
            ' the remaining attributes and is only traced.
            Try
                If Pad <> PadType.First_Tab_Values Then
                    SaveAttribute(poNode, "PadType", CStr(Pad))
                End If
                If PadInstructionToString(mePadInstruction) <> "0,1,1" Then
                    SaveAttribute(poNode, "PadInstruction", PadInstructionToString(mePadInstruction))
                End If
                ' The comparison text has to match what PadCustomValues returns for the
                ' constructor defaults, in its mixed order.
                If Join(PadCustomValues, ",") <> "0,12,20,40,6,8,10,1,2,4" Then
                    SaveAttribute(poNode, "CustomValues", Join(PadCustomValues, ","))
                End If
                If FixedSizeIndex <> 0 Then
                    SaveAttribute(poNode, "FixedSizeIndex", CStr(FixedSizeIndex))
                End If
                If PadOrientation <> 0 Then
                    SaveAttribute(poNode, "PadOrientation", CStr(PadOrientation))
                End If
                If RightClickSubtract Then
                    SaveAttribute(poNode, "RCS", CStr(RightClickSubtract))
                End If
                If AutoSelect = False Then
                    SaveAttribute(poNode, "AS", CStr(AutoSelect))
                End If
                If ShowVolumeBar = False Then
                    SaveAttribute(poNode, "SVB", CStr(ShowVolumeBar))
                End If
            Catch ex As Exception
                Trace.WriteLine("NumPickerSettings::SaveSettings Error:  " & ex.ToString, "Error")
            End Try
        End Sub

#End Region

#Region "IConfigurable"

        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "Order Entry.Quantities"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, and IsEnabled returns True for every name, so
        ''' this class neither filters nor disables any property in the configuration view.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Quantities"
            End Get
        End Property

#End Region

    End Class
End Namespace
