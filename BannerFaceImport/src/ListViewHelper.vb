' Finds rows in a ListView in two ways. One sends the native find-item window message to the
' control's handle. The others scan rows from a starting index and match a column's text, or the
' row's Tag, against a VB Like pattern. The scanning functions return the first matching index, or
' -1 when nothing matches.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module ListViewHelper
    ''' <summary>
    ''' LVM_FIRST (&amp;H1000) plus 13 is the find-item message.
    ''' </summary>
    Private Const LVM_FINDITEM As Integer = &H1000 + 13
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure LVFINDINFO
        Public flags As Integer
        Public psz As String
        Public lParam As Integer
        Public pt As Point
        Public vkDirection As Integer
    End Structure
    ''' <summary>
    ''' The ANSI alias marshals the string in the structure as ANSI text.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByRef lParam As LVFINDINFO) As Int32
    Public Function FindListViewItem(ByVal hwnd As IntPtr, ByVal item As String) As Integer
        Dim fi As LVFINDINFO
        fi.flags = 2
        fi.psz = item
        fi.lParam = 0
        fi.pt.X = 0
        fi.pt.Y = 0
        fi.vkDirection = 0
        Return SendMessage(hwnd, LVM_FINDITEM, -1, fi)
    End Function
    Public Function FindListViewSubItemLike(ByRef lv As ListView, ByVal start As Integer, ByVal col As Integer, ByVal find As String) As Integer
        For i As Integer = start To lv.Items.Count - 1
            If col = 0 Then
                If lv.Items.Item(i).Text Like find Then Return i
            Else
                ' The count check skips rows that lack this column rather than indexing past their
                ' sub-items.
                If col < lv.Items.Item(i).SubItems.Count AndAlso lv.Items.Item(i).SubItems(col).Text Like find Then Return i
            End If
        Next
        Return -1
    End Function
    Public Function FindListViewTagLike(ByRef lv As ListView, ByVal start As Integer, ByVal find As String) As Integer
        For i As Integer = start To lv.Items.Count - 1
            If lv.Items.Item(i).Tag Like find Then Return i
        Next
        Return -1
    End Function
End Module
