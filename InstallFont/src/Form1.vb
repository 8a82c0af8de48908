' Installs a TrueType font that ships beside the program, then closes the form. The font file is
' copied into the Windows Fonts folder if it is not already there. It is then loaded with
' AddFontResource and announced to other windows with WM_FONTCHANGE. Finally it is recorded under
' the profile's fonts section, and a message box reports failures.
Imports System.Runtime.InteropServices
Imports System.IO

Public Class Form1

    ' Be SURE to read the following link:
    ' http://support.microsoft.com/kb/555847 

    Const WM_FONTCHANGE = &H1D
    ''' <summary>
    ''' HWND_BROADCAST sends the message to every top-level window.
    ''' </summary>
    Const HWND_BROADCAST = &HFFFF&

    <DllImportAttribute("gdi32")> _
    Shared Function AddFontResource(ByVal lpFileName As String) As Integer

    End Function

    <DllImportAttribute("user32.dll")> _
    Public Shared Function SendMessage( _
        ByVal hWnd As Integer, _
        ByVal Msg As UInt32, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) _
            As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError := True)> _
    Public Shared Function WriteProfileString(ByVal lpszSection As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Integer
    End Function

    Sub InstallFont(ByVal FontFile As String, ByVal FontName As String, Optional ByVal SourceFontPath As String = "")
        Dim result As Integer

        Dim destFile As String

        Dim SysFontPath As String

        ' The Fonts folder is taken as a sibling of the system directory, e.g. C:\Windows\System32
        ' gives C:\Windows\Fonts\.
        SysFontPath = My.Computer.FileSystem.GetParentPath(System.Environment.SystemDirectory) & "\Fonts\"

        ' An empty source path leaves FontFile relative to the current directory.
        If SourceFontPath.Length > 0 Then SourceFontPath &= "\"

        Try
            ' An existing file of the same name is kept, not overwritten; a copy error is shown,
            ' yet the steps below still run.
            If Not My.Computer.FileSystem.FileExists(SysFontPath & FontFile) Then
                My.Computer.FileSystem.CopyFile(SourceFontPath & FontFile, _
                                                SysFontPath & FontFile, _
                                                Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                                Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        'now, add the font to the Fonts folder
        destFile = SysFontPath & FontFile
        result = AddFontResource(destFile)

        'notify other windows...
        SendMessage(HWND_BROADCAST, WM_FONTCHANGE, 0, 0)

        result = WriteProfileString("fonts", FontName & " (TrueType)", FontFile)

        ' Any return value other than exactly 1 is reported as a failure.
        If result <> 1 Then
            MsgBox("There was an error registering the required font. You may need to manually install the " & FontFile & " file. Right-clicking the file and selecting Properties should present to you the font install option.")
        End If

        ' The form closes after one attempt, whatever the outcome.
        Me.Close()

    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InstallFont("HHFMS.TTF", "HHFMS", Application.StartupPath)

    End Sub

End Class
