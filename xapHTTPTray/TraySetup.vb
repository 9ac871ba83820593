Imports System.Windows.Forms
Imports System.Threading

''' <summary>
''' The tray icon: the host's "trayicon" pair (idle, active) and a menu of its "traylist".
''' Entry i calls the host's TraySelection(i + 1); a double-click on the icon calls
''' TraySelection(0). Changes asked for from other threads are posted to the thread that loaded
''' the tray when that thread runs the forms' message loop.
''' </summary>
Public Class TraySetup
    Friend WithEvents oNotifyIcon As NotifyIcon
    Friend oMenu As ContextMenu
    Private aIcons() As Object
    Private oContext As SynchronizationContext
    Private iThread As Integer

    Public Sub Tray_Load()
        oContext = SynchronizationContext.Current
        iThread = Thread.CurrentThread.ManagedThreadId
        aIcons = oCallback.GetProperty("trayicon")
        oMenu = New ContextMenu
        Dim aList() As String = oCallback.GetProperty("traylist")
        For i As Integer = 0 To UBound(aList)
            Dim oItem As New MenuItem(aList(i))
            oItem.Tag = i + 1
            AddHandler oItem.Click, AddressOf MenuItem_Click
            oMenu.MenuItems.Add(oItem)
        Next
        oNotifyIcon = New NotifyIcon
        oNotifyIcon.ContextMenu = oMenu
        oNotifyIcon.Icon = aIcons(0)
        oNotifyIcon.Visible = True
    End Sub

    Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        oCallback.TraySelection(CShort(CType(sender, MenuItem).Tag))
    End Sub

    Private Sub oNotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles oNotifyIcon.DoubleClick
        oCallback.TraySelection(0S)
    End Sub

    Public Sub ActivateTray(ByVal sText As String)
        SetIcon(1, sText, True)
    End Sub

    Public Sub DeActivateTray(ByVal sText As String)
        SetIcon(0, sText, True)
    End Sub

    Public Sub HideTray()
        SetIcon(0, oNotifyIcon.Text, False)
    End Sub

    Private Sub SetIcon(ByVal iIcon As Integer, ByVal sText As String, ByVal bVisible As Boolean)
        If Not TypeOf oContext Is WindowsFormsSynchronizationContext OrElse iThread = Thread.CurrentThread.ManagedThreadId Then
            ShowIcon(New Object() {iIcon, sText, bVisible})
        Else
            oContext.Post(AddressOf ShowIcon, New Object() {iIcon, sText, bVisible})
        End If
    End Sub

    Private Sub ShowIcon(ByVal oState As Object)
        oNotifyIcon.Icon = aIcons(oState(0))
        oNotifyIcon.Text = Left(oState(1), 63)
        oNotifyIcon.Visible = oState(2)
    End Sub
End Class
