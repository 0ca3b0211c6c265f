' Stand-in for WMI (System.Management), built on machines that are not Windows:
' Win32_PnPEntity has one instance for each attached stand-in scanner (ScannerBus.vb).
Namespace Global.System.Management
    Public Class ManagementClass
        ''' <summary>
        ''' The path is ignored, unlike WMI: GetInstances returns these scanner entries whatever
        ''' class the path names.
        ''' </summary>
        Public Sub New(ByVal path As String)
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Dim instances As New ManagementObjectCollection
            For Each s As Global.RemotePacInstaller.StandInScanner In Global.RemotePacInstaller.ScannerBus.AttachedScanners()
                Dim obj As New ManagementObject
                obj.properties("ClassGuid") = "{4d36e978-e325-11ce-bfc1-08002be10318}"
                obj.properties("HardwareID") = New String() {s.HardwareId}
                obj.properties("Name") = "USB Serial Device (" & s.PortName & ")"
                obj.properties("Status") = "OK"
                instances.Add(obj)
            Next
            Return instances
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend ReadOnly properties As New Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
