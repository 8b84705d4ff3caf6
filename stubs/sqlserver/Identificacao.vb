' Stand-in for the store's SQL Server: the database's Identificacao procedure, answered from this
' machine: its CPU, one row per network interface's MAC, its disk.
Imports System.IO
Imports System.Net.NetworkInformation

Public Module Identificacao
    Public Function Consulta() As String
        Dim cpu = File.ReadLines("/proc/cpuinfo").FirstOrDefault(Function(l) l.StartsWith("model name"))
        cpu = If(cpu?.Split(":"c, 2)(1).Trim(), Environment.ProcessorCount & " CPU")
        Dim raiz As New DriveInfo("/")
        Dim hd = $"{raiz.Name} {raiz.DriveFormat} {raiz.TotalSize}"
        Dim macs = NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback).
            Select(Function(n) n.GetPhysicalAddress().ToString()).Where(Function(m) m <> "").ToList()
        If macs.Count = 0 Then macs.Add("000000000000")
        Dim linhas = macs.Select(Function(m) $"({Literal(cpu)}, {Literal(m)}, {Literal(hd)})")
        Return $"SELECT * FROM (VALUES {String.Join(", ", linhas)}) AS t(CPU, MAC, HD)"
    End Function

    Private Function Literal(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function
End Module
