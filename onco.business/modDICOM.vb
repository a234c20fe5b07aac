''' <summary>
''' Converts transfer syntaxes between enum values and UID text by indexing one array in which index
''' 0 means none. It also holds the listener's [dicom] settings, which are read from the settings
''' file before their first use and again by Refresh. Save writes the settings but does not reload
''' them.
''' </summary>
Public Module modDICOM
    ' The transfer syntaxes that the listener and the file reader know; 0 stands for none.
    Public Enum eTransferSyntaxUID
        IMPLICIT_VR_LE = 1
        EXPLICIT_VR_LE = 2
        EXPLICIT_VR_BE = 3
    End Enum

    ''' <summary>
    ''' Each index equals its enum value.
    ''' </summary>
    Private ReadOnly mstrTransferSyntaxUIDs() As String = {"", "1.2.840.10008.1.2", "1.2.840.10008.1.2.1", "1.2.840.10008.1.2.2"}

    Public Function TransferSyntaxUID(ByVal peTransferSyntax As eTransferSyntaxUID) As String
        ' Value 0 gives an empty string; a value outside 0–3 throws.
        Return mstrTransferSyntaxUIDs(peTransferSyntax)
    End Function

    ' The transfer syntax of the UID, or 0 for another.
    Public Function TransferSyntax(ByVal pstrUID As String) As eTransferSyntaxUID
        ' IndexOf gives -1 for an unknown UID, which Max turns into 0; trailing NUL or space
        ' padding is removed first.
        Return CType(Math.Max(0, Array.IndexOf(mstrTransferSyntaxUIDs, pstrUID.TrimEnd(ChrW(0), " "c))), eTransferSyntaxUID)
    End Function

    ' The listener's DICOM settings: the [dicom] section of the settings file.
    Public Class Settings
        Public Shared Property AETitle As String
        Public Shared Property IPAddress As String
        Public Shared Property Port As Integer
        Public Shared Property RemoteAETitle As String
        Public Shared Property RemoteIPCSTORE As String
        Public Shared Property RemotePortCSTORE As Integer

        ''' <summary>
        ''' Runs once, before any shared member is first used.
        ''' </summary>
        Shared Sub New()
            Refresh()
        End Sub

        Public Shared Sub Refresh()
            AETitle = ReadIniValue("dicom", "AETitle", "", "")
            IPAddress = ReadIniValue("dicom", "IPAddress", "", "")
            ' Val turns a missing or non-numeric value into 0.
            Port = CInt(Val(ReadIniValue("dicom", "Port", "", "")))
            RemoteAETitle = ReadIniValue("dicom", "RemoteAETitle", "", "")
            RemoteIPCSTORE = ReadIniValue("dicom", "RemoteIPCSTORE", "", "")
            RemotePortCSTORE = CInt(Val(ReadIniValue("dicom", "RemotePortCSTORE", "", "")))
        End Sub

        ' Writes the settings to the settings file; Refresh reads them back.
        Public Shared Sub Save(ByVal pstrAETitle As String, ByVal pstrIPAddress As String, ByVal plngPort As Integer, ByVal pstrRemoteAETitle As String, ByVal pstrRemoteIPCSTORE As String, ByVal plngRemotePortCSTORE As Integer)
            WriteIniValue("dicom", "AETitle", pstrAETitle, "")
            WriteIniValue("dicom", "IPAddress", pstrIPAddress, "")
            WriteIniValue("dicom", "Port", CStr(plngPort), "")
            WriteIniValue("dicom", "RemoteAETitle", pstrRemoteAETitle, "")
            WriteIniValue("dicom", "RemoteIPCSTORE", pstrRemoteIPCSTORE, "")
            WriteIniValue("dicom", "RemotePortCSTORE", CStr(plngRemotePortCSTORE), "")
        End Sub
    End Class
End Module

