' Stand-in for Sysinternals' handle.exe on Linux: "handle.exe [-accepteula] FOLDER" prints one line
' for each open file under FOLDER, read from /proc/PID/fd, in handle's form:
'   name pid: 1234 type: File 1A4: /path/to/file
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace WelveTias

    Public Module Handle

        <DllImport("libc", SetLastError:=True)>
        Private Function readlink(path As String, buffer As Byte(), size As IntPtr) As IntPtr
        End Function

        Public Sub Main(args As String())
            Dim folder = args.Where(Function(a) Not a.StartsWith("-")).LastOrDefault()
            If folder Is Nothing Then
                Console.WriteLine("Usage: handle.exe [-accepteula] FOLDER")
                Return
            End If
            folder = folder.Replace("\", "/").TrimEnd("/"c)
            For Each proc In Directory.GetDirectories("/proc").Where(Function(d) Integer.TryParse(Path.GetFileName(d), Nothing))
                Try
                    Dim name = File.ReadAllText(Path.Combine(proc, "comm")).Trim()
                    For Each fd In Directory.GetFiles(Path.Combine(proc, "fd"))
                        Dim buffer(4095) As Byte
                        Dim n = readlink(fd, buffer, New IntPtr(buffer.Length)).ToInt32()
                        If n <= 0 Then Continue For
                        Dim target = Encoding.UTF8.GetString(buffer, 0, n)
                        If target = folder OrElse target.StartsWith(folder & "/") Then
                            Console.WriteLine(name & " pid: " & Path.GetFileName(proc) & " type: File " & Integer.Parse(Path.GetFileName(fd)).ToString("X") & ": " & target)
                        End If
                    Next
                Catch ex As Exception
                    ' A process that ended or can't be read is passed over.
                End Try
            Next
        End Sub

    End Module

End Namespace
