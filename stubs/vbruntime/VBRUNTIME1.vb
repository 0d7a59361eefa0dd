' Stand-in for two Microsoft.VisualBasic runtime members that fail under Mono on Linux: ChDrive and
' GetObject with a "winmgmts:" moniker. The module lives in the global namespace, so an unqualified
' ChDrive(...) or GetObject(...) in the program binds here before the Microsoft.VisualBasic import.

Public Module VBRUNTIME1

    ''' <summary>
    ''' Makes the drive of Drive current. This file system has one root and no drive letters, so
    ''' there is never another drive to change to: paths and "" are accepted and nothing changes.
    ''' </summary>
    Public Sub ChDrive(ByVal Drive As String)
    End Sub

    ''' <summary>
    ''' A "winmgmts:" moniker gives the WMI stand-in (WbemScripting.SWbemServices); anything else
    ''' goes on to Microsoft.VisualBasic.Interaction.GetObject.
    ''' </summary>
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then
            Return WbemScripting.SWbemServices.FromMoniker(PathName)
        End If
        Return Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function

End Module
