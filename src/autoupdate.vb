' Updates a client program from a network share when the form is shown. It stops running copies of
' the program, maps the share to drive Z:, and then handles an executable and a library in turn.
' Each file is copied over the local one when the share's copy has a later timestamp or no local
' copy exists. A list file must exist on the share before any file is checked. Afterwards the
' drive is unmapped and the form closes, and closing starts the program with an /autoboot
' argument.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class autoupdate
    ''' <summary>
    ''' Mirrors the layout of the Win32 NETRESOURCE record that WNetAddConnection2 reads, so the
    ''' field order must stay as it is.
    ''' </summary>
    Structure NETRESOURCE
        Dim dwScope As Integer
        Dim dwType As Integer
        Dim dwDisplayType As Integer
        Dim dwUsage As Integer
        Dim lpLocalName As String
        Dim lpRemoteName As String
        Dim lpComment As String
        Dim lpProvider As String
    End Structure
    Public Declare Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2A" (ByVal lpNetResource() As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    Public Declare Function WNetCancelConnection2 Lib "mpr.dll" Alias "WNetCancelConnection2A" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer
    Private Sub autoupdate_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim i As Integer
        Dim NetDisk As NETRESOURCE() '声明一个对象数组NetDisk()
        Dim newMD As Date
        Dim oldMd As Date
        ReDim NetDisk(1) '重新定义数组大小为2
        ' Running instances are stopped first so that FileCopy can overwrite their executable.
        KillProcess()
        NetDisk(0).dwType = 1 '设置资源的类型
        NetDisk(0).lpLocalName = "Z:" '驱动器号
        '设置远程名
        NetDisk(0).lpRemoteName = "\\updateserver.example\ERP\Client\Bin"
        ' Any existing mapping of Z: is dropped first so that the new connection can take that
        ' drive letter; the return value is not checked.
        WNetCancelConnection2("Z:", 0, True)
        i = WNetAddConnection2(NetDisk, "", "User", 1)
        Application.DoEvents()
        Try
            Me.Focus()
            ' The list file is only tested for presence; its contents are never read.
            If File.Exists("Z:\list.dat") Then
                i = 0
                pbMain.Minimum = 0
                pbMain.Maximum = 2
                pbMain.Value = 0
                i = 0

                ' The counter takes the values 1 and 2: pass 1 handles the executable and pass 2
                ' the library, and the progress bar reads 1 of 2 and then 2 of 2.
                Do While i < 2
                    i = i + 1
                    pbMain.Value = i
                    Application.DoEvents()
                    Try
                        If i = 1 Then
                            newMD = FileDateTime("Z:\ProjectKH.exe")
                        ElseIf i = 2 Then
                            newMD = FileDateTime("Z:\Micolibrary.dll")
                        Else
                            Exit Do
                        End If
                        ' This inner Try keeps a missing local file apart from a missing file on
                        ' the share, which the outer Catch handles.
                        Try
                            If i = 1 Then
                                oldMd = FileDateTime(Application.StartupPath & "\ProjectKH.exe")
                            ElseIf i = 2 Then
                                oldMd = FileDateTime(Application.StartupPath & "\Micolibrary.dll")
                            Else
                                Exit Do
                            End If
                            ' The file is copied only when the share's copy is strictly newer: a
                            ' share copy at 10:05 and a local copy at 10:00 triggers a copy, while
                            ' equal times are skipped.
                            If newMD > oldMd Then
                                If i = 1 Then
                                    FileCopy("Z:\ProjectKH.exe", Application.StartupPath & "\ProjectKH.exe")
                                ElseIf i = 2 Then
                                    FileCopy("Z:\Micolibrary.dll", Application.StartupPath & "\Micolibrary.dll")
                                Else
                                    Exit Do
                                End If
                            End If
                        Catch Fex As FileNotFoundException
                            ' With no local copy there is nothing to compare, so the share's file
                            ' is copied directly.
                            If i = 1 Then
                                FileCopy("Z:\ProjectKH.exe", Application.StartupPath & "\ProjectKH.exe")
                            ElseIf i = 2 Then
                                FileCopy("Z:\Micolibrary.dll", Application.StartupPath & "\Micolibrary.dll")
                            Else
                                Exit Do
                            End If
                        End Try
                    Catch Fex As FileNotFoundException
                        ' A file missing from the share skips only that file, and the loop goes on
                        ' to the next one.
                        MsgBox("源文件不存在则不做任何处理")
                    End Try
                Loop
            Else
                MsgBox("没有找到更新文件列表！ ", MsgBoxStyle.Critical)
                Application.DoEvents()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.DoEvents()
        End Try
        ' Every exception inside the Try above is caught, so this unmapping runs on every path
        ' before the form closes.
        WNetCancelConnection2("Z:", 1, True)
        Me.Close()
    End Sub
    Private Sub autoupdate_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        pbMain.PerformStep()
    End Sub
    Private Sub KillProcess()
        '查找一个进程
        Dim i As Integer
        Dim myProcess As Process() = Process.GetProcessesByName("ProjectKH")
        For i = 0 To myProcess.Length - 1
            myProcess(i).Kill()
            ' Waiting until each process exits lets its lock on the executable end before the copy
            ' starts.
            myProcess(i).WaitForExit()
        Next
    End Sub
    Private Sub autoupdate_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            ' This runs on every close, whether or not a file was updated.
            Shell("ProjectKH.exe /autoboot", vbNormalFocus)
        Catch ex As FileNotFoundException
            MsgBox("系统不存在！ ", MsgBoxStyle.Critical)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
