Imports System.Management

''' <summary>
''' Helper module for easily identifying the machine/computer.
''' </summary>
Public Module ComputerIDHelper
    ''' <summary>
    ''' Get a list of MAC addresses. These are a reasonably robust way of identifying a machine.
    ''' Disclaimer: MUST have NetworkAdapter or Operating System to return a non-empty list.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetMacAddresses() As List(Of String)
        ' Each Win32_NetworkAdapterConfiguration instance is one adapter configuration.
        ' Entries are not de-duplicated.
        Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim moc As ManagementObjectCollection = mc.GetInstances()
        Dim macAddresses As List(Of String) = New List(Of String)()

        For Each mo As ManagementObject In moc
            Try
                ' Adapters without a hardware address report null and are skipped.
                If Not IsNothing(mo("MacAddress")) Then
                    ' Removing zeros and colons leaves nothing for an all-zero address, so
                    ' such entries are dropped.
                    If CType(mo("MacAddress"), String).Replace("0", "").Replace(":", "").Length > 0 Then
                        macAddresses.Add(CType(mo("MacAddress"), String))
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        Return macAddresses
    End Function
End Module
