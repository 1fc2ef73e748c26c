''' <summary>
''' Runs as a hidden helper that reads a fixed-width command line, turns four five-character fields
''' into rectangle coordinates, and passes them with the low-level mouse hook type to InstallHook in
''' MouseRestric.dll. Any malformed argument or runtime error ends the process before a hook is
''' installed, and UnHook is called when the form closes.
''' </summary>
Public Class Form1
#Region "Declarations"
    Private Declare Function InstallHook Lib "MouseRestric.dll" (ByVal HookType As Integer, ByVal hwnd As Integer, ByVal left As Integer, ByVal Top As Integer, ByVal Right As Integer, ByVal Bottom As Integer) As Integer
    Private Declare Function UnHook Lib "MouseRestric.dll" () As Integer
    Private Const WH_MOUSE_LL As Integer = 14
    Private Command_String As String
    Private Left_String As String
    Private Top_String As String
    Private Right_String As String
    Private Bottom_String As String
    Private Left_Integer As Integer
    Private Top_Integer As Integer
    Private Right_Integer As Integer
    Private Bottom_Integer As Integer
#End Region
#Region "Form Events"
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        UnHook()
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any runtime error during loading jumps to Stop_There, which ends the process.
        On Error GoTo Stop_There

        Me.Visible = False
        Me.Top = -2000

        Command_String = Command()

        ' The argument must be exactly 30 characters: a 10-character tag plus four 5-character
        ' fields, so "MouseScope00100002000080000600" gives Left 100, Top 200, Right 800, Bottom
        ' 600.
        If Command_String.Length <> 30 Then
            End
        End If
        If Command_String.Substring(0, 10) <> "MouseScope" Then
            End
        End If

        Left_String = Command_String.Substring(10, 5)
        Top_String = Command_String.Substring(15, 5)
        Right_String = Command_String.Substring(20, 5)
        Bottom_String = Command_String.Substring(25, 5)

        If IsNumeric(Left_String) Then
            Left_Integer = CInt(Left_String)
        Else
            End
        End If
        If IsNumeric(Top_String) Then
            Top_Integer = CInt(Top_String)
        Else
            End
        End If
        If IsNumeric(Right_String) Then
            Right_Integer = CInt(Right_String)
        Else
            End
        End If
        If IsNumeric(Bottom_String) Then
            Bottom_Integer = CInt(Bottom_String)
        Else
            End
        End If

        ' The window handle is passed as 0, and the return value is not checked.
        InstallHook(WH_MOUSE_LL, 0, Left_Integer, Top_Integer, Right_Integer, Bottom_Integer)
        Exit Sub
Stop_There:
        End
    End Sub
#End Region
End Class
