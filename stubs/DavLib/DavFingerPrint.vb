' Stand-in for the maker's DavLib library, which can't be had here: only the members the licence
' dialogs call. It fingerprints this machine from what .NET can read of it (the network adapters'
' physical addresses, the machine name and the processor count), so the result is the same on every
' run on one machine and differs on another.

Namespace DavLib
    Public Class DavFingerPrint
        Private Const Version As String = "1"

        ''' <summary>
        ''' fingerprint gets the first 64 bits of the SHA-256 of the hardware string, as "0" and "1"
        ''' characters; hardware gets that string. salt, when given, is hashed with it.
        ''' </summary>
        Public Shared Sub GetBinFingerPrint(ByRef fingerprint As String, ByRef hardware As String, ByVal salt As String)
            hardware = HardwareString()
            Dim hash As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(hardware & salt))
            fingerprint = String.Concat(hash.Take(8).Select(Function(b) Convert.ToString(b, 2).PadLeft(8, "0"c)))
        End Sub

        Public Shared Sub GetFingerPrintVersion(ByRef version As String)
            version = DavFingerPrint.Version
        End Sub

        Public Shared Sub GetBinHardwareDescription(ByRef description As String)
            description = "Machine " & Environment.MachineName & ", " & Environment.ProcessorCount &
                " processors, adapters " & String.Join(" ", PhysicalAddresses())
        End Sub

        Private Shared Function HardwareString() As String
            Return String.Join("|", PhysicalAddresses()) & "|" & Environment.MachineName & "|" & Environment.ProcessorCount
        End Function

        ''' <summary>
        ''' Sorted, so that the order in which the system lists its adapters does not matter.
        ''' </summary>
        Private Shared Function PhysicalAddresses() As String()
            Return NetworkInterface.GetAllNetworkInterfaces().
                Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback).
                Select(Function(n) n.GetPhysicalAddress().ToString()).
                Where(Function(a) a <> "").
                OrderBy(Function(a) a).ToArray()
        End Function
    End Class
End Namespace
