Imports System.Runtime.InteropServices

''' <summary>
''' The netapi32.dll calls that NetworkComputersInfo uses to list the computers of the network.
''' </summary>
Friend NotInheritable Class NativeMethods

    Friend NotInheritable Class Net32API

        ''' <summary>
        ''' SERVER_INFO_101: one entry of the buffer that NetServerEnum returns at level 101.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Friend Structure ComputerInfo101
            Public Platform_ID As Int32
            Public Name As String
            Public Version_Major As Int32
            Public Version_Minor As Int32
            Public Type As Int32
            Public Comment As String
        End Structure

        <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
        Friend Shared Function NetServerEnum(ByVal serverName As IntPtr, ByVal level As Int32, ByRef bufPtr As IntPtr, ByVal prefMaxLen As Int32, ByRef entriesRead As Int32, ByRef totalEntries As Int32, ByVal serverType As Int32, ByVal domain As String, ByRef resumeHandle As Int32) As Int32
        End Function

        <DllImport("netapi32.dll")>
        Friend Shared Function NetApiBufferFree(ByVal buffer As IntPtr) As Int32
        End Function

    End Class

End Class
