' Supplies the shared identity, naming, validation and configuration behaviour for order
' templates. Identity rests on UniqueID, fixed at construction from the given text or a fresh
' GUID. Equals, the IEquatable method and GetHashCode all compare that value, so two instances
' with the same ID are interchangeable in hashed collections. CheckTemplateName and
' CheckTemplateShortName test a candidate against a caller-supplied collection with IsNameUnique
' or IsShortNameUnique, bumping a numeric suffix until no clash remains. IsValid delegates the
' name check to IsValidName, and most methods trace and swallow exceptions rather than throw.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplates.Templates

    <Global.DALLEDEX.T4Grid.Configuration.Configurable("Template")>
    Public MustInherit Class OrderTemplateBase
        Implements IEquatable(Of OrderTemplateBase)
        Implements IConfigurable

        Public MustOverride Property Name As String

        Public MustOverride Property ShortName As String

        Public MustOverride ReadOnly Property TemplateType As OrderTemplateType
        ''' <summary>
        ''' Creates a new Templates instance.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Creates a new Template instance.
        ''' </summary>
        ''' <param name="uniqueid">The UniqueID of this Template.</param>
        Public Sub New(ByVal uniqueid As String)
            Try
                If String.IsNullOrWhiteSpace(uniqueid) Then
                    msUniqueID = Guid.NewGuid.ToString
                Else
                    msUniqueID = uniqueid
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
        End Sub

        ''' <summary>
        ''' This is Nothing when the parameterless constructor was used, unless a derived class
        ''' overrides it.
        ''' </summary>
        Public Overridable ReadOnly Property UniqueID As String
            Get
                Return msUniqueID
            End Get
        End Property

        Private msUniqueID As String

        ''' <summary>
        ''' Each instance gets its own GUID for ObjectId, so two instances that are Equal by
        ''' UniqueID still report different ObjectId values.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        Public Overridable Function IsSystemTemplate() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' With a Nothing collection the name comes back unchanged. For example, if "Orders" and
        ''' "Orders (1)" both exist, "Orders" first becomes "Orders (1)"; then the suffix 1 is read
        ''' and incremented, giving "Orders (2)". After 1001 attempts the loop stops and returns the
        ''' last candidate even if it still clashes.
        ''' </summary>
        Friend Function CheckTemplateName(ByVal templates As IEnumerable(Of OrderTemplateBase), ByVal name As String) As String
            Dim sreturn = name
            Try
                If templates IsNot Nothing Then

                    Dim n As Integer
                    Dim count As Integer = 0
                    Do Until Me.IsNameUnique(templates, sreturn) OrElse count > 1000
                        If sreturn Like "* (*)" Then
                            ' index lands on the "(" itself. For "Orders (1)" that is 7, end_ is 9
                            ' and len is 2, so the substring below is "1".
                            Dim index = sreturn.LastIndexOf(" (") + 1
                            Dim end_ = sreturn.Length - 1
                            Dim len = end_ - index
                            ' This reads the text between the last " (" and the closing ")". If it
                            ' is not a number, TryParse leaves n at 0, so the suffix restarts at
                            ' 1.
                            Dim ns = sreturn.Substring(index + 1, len - 1)
                            Integer.TryParse(ns, n)
                            n += 1
                            ' Drops the space before "(" along with the old suffix.
                            Dim s = sreturn.Remove(index - 1)
                            sreturn = String.Format("{0} ({1})", s, n)
                        Else
                            sreturn = String.Format("{0} ({1})", sreturn, 1)
                        End If
                        count += 1
                    Loop
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return sreturn
        End Function

        ''' <summary>
        ''' Runs the same search as CheckTemplateName but with a "-n" suffix. A Nothing collection
        ''' makes IsShortNameUnique return True at once, so the name is returned unchanged. For
        ''' example, a taken "Flat" gives "Flat-1", and if that is also taken, "Flat-2".
        ''' </summary>
        Friend Function CheckTemplateShortName(ByVal templates As IEnumerable(Of OrderTemplateBase), ByVal name As String) As String
            Dim sreturn = name
            Try
                Dim n As Integer
                Dim count As Integer = 0
                Do Until Me.IsShortNameUnique(templates, sreturn) OrElse count > 1000
                    If sreturn Like "*-*" Then
                        ' IndexOf finds the first dash. For "A-B-3" the text after it is "B-3",
                        ' TryParse fails, and the result is "A-1".
                        Dim index = sreturn.IndexOf("-")
                        Dim end_ = sreturn.Length
                        Dim len = end_ - index

                        Dim ns = sreturn.Substring(index + 1, len - 1)
                        Integer.TryParse(ns, n)
                        n += 1
                        Dim s = sreturn.Remove(index)
                        sreturn = String.Format("{0}-{1}", s, n)
                    Else
                        sreturn = String.Format("{0}-{1}", sreturn, 1)
                    End If
                    count += 1
                Loop
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return sreturn
        End Function
      
        ''' <summary>
        ''' Returns False at the first template whose Name equals the candidate. A Nothing
        ''' collection, or an exception while enumerating, leaves the result True.
        ''' </summary>
        Private Function IsNameUnique(ByVal templates As IEnumerable(Of OrderTemplateBase), ByVal name As String) As Boolean
            Dim bok As Boolean = True
            Try
                If templates IsNot Nothing Then
                    For Each t In templates
                        If name = t.Name Then Return False
                    Next
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return bok
        End Function

        ''' <summary>
        ''' Works as the short-name counterpart of IsNameUnique and gives the same True result for a
        ''' Nothing collection or a failed enumeration.
        ''' </summary>
        Private Function IsShortNameUnique(ByVal templates As IEnumerable(Of OrderTemplateBase), ByVal shortname As String) As Boolean
            Dim bok As Boolean = True
            Try
                If templates IsNot Nothing Then
                    For Each t In templates
                        If shortname = t.ShortName Then Return False
                    Next
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return bok
        End Function

        ''' <summary>
        ''' Returns True if the template is valid.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return Me.IsValid(Nothing)
        End Function

        ''' <summary>
        ''' Returns True if the templates is valid.
        ''' </summary>
        ''' <param name="firstreason">Provides the first failure reason if the template is invalid.</param>
        Public Overridable Function IsValid(ByRef firstreason As String) As Boolean
            ' Starts False so that an exception during the check reports the template as invalid.
            Dim bReturn As Boolean = False
            Try
                Dim bOK As Boolean = True
                ' bOK is always True here, so this branch runs exactly when IsValidName rejects
                ' the name. firstreason is written only on that failure path.
                If bOK = Not Me.IsValidName(Name) Then
                    firstreason = ResourceManager.GetResourceString(Me.GetType, "Please provide a valid name.  (a..Z, 0..9, space, -, _).")
                Else
                    bReturn = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return bReturn
        End Function

        ''' <summary>
        ''' Returns if the value is a valid name.
        ''' </summary>
        Public Shared Function IsValidName(ByVal value As String) As Boolean
            Dim bok = True
            Try
                If String.IsNullOrEmpty(value) Then Return False
                For Each ch As Char In value
                    If Char.IsLetterOrDigit(ch) OrElse Char.IsWhiteSpace(ch) OrElse "_-()".Contains(ch.ToString) Then
                    Else
                        bok = False : Exit For
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return bok
        End Function
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

        Public Overridable ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Template"
            End Get
        End Property
        
        ''' <summary>
        ''' The base defaults return True from FilterProperty and False from IsEnabled for every
        ''' property. Derived templates override these to single out their own settings.
        ''' </summary>
        Public Overridable Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return True
        End Function
        
        Public Overridable Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return False
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "General"
            End Get
        End Property

        ''' <summary>
        ''' Matches on the same reference or on the UniqueID text via String.Equals, which is
        ''' ordinal and case-sensitive. Nothing or a non-template object gives False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim breturn As Boolean = False
            Try
                If obj IsNot Nothing Then
                    Dim t = TryCast(obj, OrderTemplateBase)
                    If t IsNot Nothing Then
                        If t Is Me OrElse t.UniqueID.Equals(Me.UniqueID) Then breturn = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, String.Empty, String.Empty)
            End Try
            Return breturn
        End Function

        ''' <summary>
        ''' Routes through Equals(Object), so Nothing gives False.
        ''' </summary>
        Public Function Equals1(ByVal other As OrderTemplateBase) As Boolean Implements IEquatable(Of OrderTemplateBase).Equals
            Return Me.Equals(TryCast(other, Object))
        End Function

        ''' <summary>
        ''' Hashes the same UniqueID that Equals compares, so equal templates land in one hash
        ''' bucket.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.UniqueID.GetHashCode
        End Function
    End Class
End Namespace
