Imports System.IO 'Fileオブジェクト使用のため
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module Module1
    Public Sub Main()
        Try

            Dim parent As String

            'コマンドライン引数を配列で取得する
            Dim cmds As String() = Environment.GetCommandLineArgs()

            '拡張子を関連付けている実行ファイルが存在するか調べる
            Dim path As String
            'tmpファイルを開いて、1行目を文字列として変数に取得する
            Using sr As StreamReader = File.OpenText(cmds(1))
                ' Only the first line of the file named by the first command-line argument is
                ' used; if no argument is given, cmds(1) throws and the Catch sets exit code 1.
                parent = sr.ReadLine()
                sr.Close()
            End Using

            path = FindAssociatedExecutableFile()

            Dim parentChars() As Char
            Dim executepath As String

            '本体実行
            If path = "" Then
                ' A missing command value comes back as Nothing, which VB also treats as equal to
                ' "", so nothing is launched.
                Exit Sub
            Else
                '配列にばらす。文字コードの問題をわけるため
                parentChars = parent.ToCharArray
                ' The " %1" placeholder is removed because the argument is appended below as one
                ' quoted argument.
                executepath = path.Replace(" %1", "")
                executepath = executepath & " """

                'パラメータを1つの引数として追加（引用符と、その前や末尾の\をエスケープ）
                Dim parentChar As Char
                Dim slashes As Integer = 0
                For Each parentChar In parentChars
                    ' Backslashes directly before a quote are doubled and one more escapes the
                    ' quote, e.g. a\"b becomes a\\\"b.
                    If parentChar = """"c Then executepath = executepath & New String("\"c, slashes + 1)
                    slashes = If(parentChar = "\"c, slashes + 1, 0)
                    executepath = executepath & parentChar
                Next
                ' Trailing backslashes are doubled so that the closing quote is not escaped, e.g.
                ' C:\x\ ends as C:\x\\".
                executepath = executepath & New String("\"c, slashes) & """"

                ' Runs minimized and returns at once, without waiting for the program to end.
                Shell(executepath, AppWinStyle.MinimizedFocus, False, -1)
            End If

        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub

    ''' <summary>
    ''' 拡張子を関連付けている実行ファイルのパスを返す
    ''' </summary>
    ''' <returns>実行ファイルのパス</returns>
    Public Function FindAssociatedExecutableFile() As String
        Dim appPath As String
        Dim assocSubKey As RegistryKey, commandSubKey As RegistryKey
        Dim fileType = ".tmap"

        assocSubKey = Registry.ClassesRoot.OpenSubKey(fileType)
        If assocSubKey Is Nothing Then
            Throw New Exception("見つかりませんでした。")
        End If

        ' The default value of the ".tmap" key names the file type whose open command is read
        ' next.
        fileType = assocSubKey.GetValue("")
        assocSubKey.Close()

        commandSubKey = Registry.ClassesRoot.OpenSubKey( _
            String.Format("{0}\shell\{1}\command", fileType, "open"))
        If commandSubKey Is Nothing Then
            Throw New Exception("見つかりませんでした。")
        End If

        appPath = commandSubKey.GetValue("")
        commandSubKey.Close()

        Return appPath
    End Function

End Module
