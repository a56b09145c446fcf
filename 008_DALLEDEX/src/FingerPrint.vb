Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A token for this machine and user. The front-end, its RTD server and the Excel clients each
''' compute it and compare, so a client only talks to the front-end on its own machine.
''' </summary>
Public Module FingerPrint

    Private msFingerPrint As String = Nothing
    Private ReadOnly moLock As New Object

    ''' <summary>Works the token out (again, with pbRecalculate) and keeps it.</summary>
    Public Sub CalcFingerPrint(ByVal pbRecalculate As Boolean, ByVal pbSimulator As Boolean)
        SyncLock moLock
            If msFingerPrint IsNot Nothing AndAlso Not pbRecalculate Then Return
            Dim lsSource As String = String.Join("|", Environment.MachineName, Environment.UserName, Environment.UserDomainName,
                                                 Environment.OSVersion.Platform.ToString(), Environment.ProcessorCount.ToString())
            Using loSha As SHA256 = SHA256.Create()
                Dim lbHash() As Byte = loSha.ComputeHash(Encoding.UTF8.GetBytes(lsSource))
                msFingerPrint = BitConverter.ToString(lbHash, 0, 16).Replace("-", "")
            End Using
        End SyncLock
    End Sub

    Public Function FingerPrint() As String
        If msFingerPrint Is Nothing Then CalcFingerPrint(False, False)
        Return msFingerPrint
    End Function

    ''' <summary>True when the machine's firmware names a hypervisor.</summary>
    Public Function IsVirtualMachine() As Boolean
        Dim lsVendor As String = ""
        Try
            For Each lsFile As String In {"/sys/class/dmi/id/sys_vendor", "/sys/class/dmi/id/product_name"}
                If IO.File.Exists(lsFile) Then lsVendor &= IO.File.ReadAllText(lsFile) & " "
            Next
            If lsVendor = "" AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Using loSearcher As New Management.ManagementObjectSearcher("SELECT Manufacturer, Model FROM Win32_ComputerSystem")
                    For Each loItem As Management.ManagementBaseObject In loSearcher.Get()
                        lsVendor &= CStr(loItem("Manufacturer")) & " " & CStr(loItem("Model")) & " "
                    Next
                End Using
            End If
        Catch ex As Exception
            Return False
        End Try
        lsVendor = lsVendor.ToLowerInvariant()
        Return {"vmware", "virtualbox", "qemu", "kvm", "xen", "hyper-v", "virtual machine", "bochs", "parallels"}.Any(Function(s) lsVendor.Contains(s))
    End Function

End Module
