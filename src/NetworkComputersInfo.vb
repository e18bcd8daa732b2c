Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Security.Permissions

''' <summary>
''' Lists computers through NetServerEnum and reports failures only through LogMessage, never by
''' throwing.
''' </summary>
Public Class NetworkComputersInfo

    ''' <summary>
    ''' Raised once when enumeration fails; the caller then also receives an empty collection.
    ''' </summary>
    Event LogMessage As EventHandler(Of LorrinixLogEventArgs)

    ''' Summary
    '''		  Detail about computer
    ''' Remarks
    '''    Model Property for Computer Detail 
    Public Class ComputerDetail
        ''' <summary>
        ''' Values are stored exactly as read from the native entry, without checks.
        ''' </summary>
        Private m_PlatformId As Int32
        Private m_Name As String
        Private m_VersionMajor As Int32
        Private m_VersionMinor As Int32
        Private m_Type As Int32
        Private m_Comment As String

        Public Overloads Property PlatformId() As Int32
            Get
                Return m_PlatformId
            End Get
            Set(ByVal Value As Int32)
                m_PlatformId = Value
            End Set
        End Property
        Public Overloads Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                m_Name = Value
            End Set
        End Property
        Public Overloads Property VersionMajor() As Int32
            Get
                Return m_VersionMajor
            End Get
            Set(ByVal Value As Int32)
                m_VersionMajor = Value
            End Set
        End Property
        Public Overloads Property VersionMinor() As Int32
            Get
                Return m_VersionMinor
            End Get
            Set(ByVal Value As Int32)
                m_VersionMinor = Value
            End Set
        End Property
        Public Overloads Property Type() As Int32
            Get
                Return m_Type
            End Get
            Set(ByVal Value As Int32)
                m_Type = Value
            End Set
        End Property
        Public Overloads Property Comment() As String
            Get
                Return m_Comment
            End Get
            Set(ByVal Value As String)
                m_Comment = Value
            End Set
        End Property

        ''' <summary>
        ''' Class constructor
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Class constructor
        ''' </summary> 
        ''' <param name="infoPlatformId"></param>
        ''' <param name="infoName"></param>
        ''' <param name="infoVersionMajor"></param>
        ''' <param name="infoVersionMinor"></param>
        ''' <param name="infoType"></param>
        ''' <param name="infoComment"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal infoPlatformId As Int32, _
                       ByVal infoName As String, _
                       ByVal infoVersionMajor As Int32, _
                       ByVal infoVersionMinor As Int32, _
                       ByVal infoType As Int32, _
                       ByVal infoComment As String)

            With Me
                .m_PlatformId = infoPlatformId
                .m_Name = infoName
                .m_VersionMajor = infoVersionMajor
                .m_VersionMinor = infoVersionMinor
                .m_Type = infoType
                .m_Comment = infoComment
            End With
        End Sub

        ''' <summary>
        ''' Override default ToString to output object class values.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' Set the culture info 
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            ' Set the format using indexed parameters.
            Dim format As String = "ComputerDetail : PlatformID {0}; Name: {1}; VersionMajor: {2}; VersionMinor: {3}; Type: {4}; Comment: {5}"
            ' Call the string.format method with the culture, the format, and the objects.
            Return String.Format(culture, _
                                 format, _
                                 m_PlatformId, _
                                 m_Name, _
                                 m_VersionMajor, _
                                 m_VersionMinor, _
                                 m_Type, _
                                 m_Comment)
        End Function
    End Class

    ''' Summary
    ''' List Computers
    ''' Remarks
    '''   Use this method to find and list the computers in the network 
    ''' Return collection of computer details
    <CustomPermissionAttribute(SecurityAction.LinkDemand)>
    Public Overloads Function ListComputers() As Collections.ObjectModel.Collection(Of ComputerDetail)
        ' Nothing is passed on as the domain, so the listing is not limited to one domain.
        Return ListComputers(Nothing)
    End Function

    ''' Summary
    ''' List Computers
    ''' Remarks
    '''   Use this method to find and list the computers in the network for one domain 
    ''' Return collection of computer details
    <CustomPermissionAttribute(SecurityAction.LinkDemand)>
    Public Overloads Function ListComputers(ByVal domainName As String) As Collections.ObjectModel.Collection(Of ComputerDetail)
        Dim Info101 As NativeMethods.Net32API.ComputerInfo101
        Dim Bufptr As IntPtr
        Dim EntriesRead As Int32, TotalEntries As Int32, Res As Int32
        Dim ResumeHandle As Int32
        Dim Level As Int32 = 101
        Dim x As Int32
        Dim server As ComputerDetail
        Dim serverCollection As New Collections.ObjectModel.Collection(Of ComputerDetail)
        'Geting Server informations
        Res = NativeMethods.Net32API.NetServerEnum(0, Level, Bufptr, -1, EntriesRead, TotalEntries, -1, domainName, ResumeHandle)
        ' Call the API to enumerate servers
        If Res <> 0 Then
            'Raise Error Message
            RaiseEvent LogMessage(Me, New LorrinixLogEventArgs("An Error has occured"))
            ' On a nonzero result the caller gets an empty collection, never Nothing, and only
            ' the event signals the failure.
            Return serverCollection
        End If

        ' Bufptr is moved forward for each entry, so the start address is kept to free the
        ' whole buffer afterwards.
        Dim bufferStart As IntPtr = Bufptr
        ' Only the EntriesRead entries returned by this single call are listed. With zero
        ' entries the loop body never runs and the buffer is still freed.
        For x = 0 To EntriesRead - 1
            'Collect each entry
            ' PtrToStructure copies the entry, including its strings, into managed memory, so
            ' the objects stay valid after the buffer is freed.
            Info101 = CType(Marshal.PtrToStructure(Bufptr, GetType(NativeMethods.Net32API.ComputerInfo101)), NativeMethods.Net32API.ComputerInfo101)
            ' Entries lie back to back, so the pointer steps by the size Marshal.SizeOf reports
            ' for one structure.
            Bufptr = Bufptr + Marshal.SizeOf(Info101)

            server = New ComputerDetail( _
                                        Info101.Platform_ID, _
                                        Info101.Name, _
                                       Info101.Version_Major, _
                                       Info101.Version_Minor, _
                                        Info101.Type, _
                                       Info101.Comment)
            ' Entries are added in the order the native call returned them.
            serverCollection.Add(server)
            server = Nothing
        Next
        ' Free the allocated buffer.
        NativeMethods.Net32API.NetApiBufferFree(bufferStart)

        ' The buffer has been freed by now, and the collection holds only managed copies.
        Return serverCollection
    End Function
End Class
