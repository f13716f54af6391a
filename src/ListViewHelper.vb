' Finds rows in a WinForms ListView, either natively through a find message sent to the control's
' window handle or by scanning items with the VB Like operator. The native search fills an
' LVFINDINFO and sends it with SendMessage. The Like searches begin at a caller-given index and
' return the first matching index or -1.
Option Explicit On
Imports System.Runtime.InteropServices

Module ListViewHelper

#Region "Find_Item"
    ''' <summary>
    ''' Sequential layout keeps the field order so the structure marshals to the layout the native
    ''' message reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LVFINDINFO
        Dim flags As Integer
        Dim psz As String
        Dim lParam As Integer
        Dim pt As Point
        Dim vkDirection As Integer
    End Structure

    Private Declare Function SendMessage Lib "user32" _
        Alias "SendMessageA" (ByVal hwnd As IntPtr, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByRef lParam As LVFINDINFO) As Integer

    Public Function FindListViewItem(ByVal hwnd As IntPtr, ByVal item As String) As Integer
        Dim lvf As LVFINDINFO

        lvf.flags = 2
        lvf.psz = item
        lvf.lParam = 0
        lvf.pt.X = 0
        lvf.pt.Y = 0
        lvf.vkDirection = 0

        ' A wParam of -1 starts the search at the first item; the reply is the found index, or -1
        ' when nothing matches.
        Return SendMessage(hwnd, LVM_FINDITEM, -1, lvf)
    End Function

    Private Const LVM_FINDITEM As Integer = 4096 + 13

#End Region

    Public Function FindListViewSubItemLike(ByRef lv As ListView, ByVal start As Integer, ByVal col As Integer, ByVal find As String) As Integer
        For i = start To lv.Items.Count - 1
            If col = 0 Then
                If lv.Items(i).Text Like find Then
                    Return i
                End If
            Else
                ' Every scanned item must have a subitem at col, or this indexer throws.
                If lv.Items(i).SubItems(col).Text Like find Then
                    Return i
                End If
            End If
        Next

        Return -1
    End Function

    Public Function FindListViewTagLike(ByRef lv As ListView, ByVal start As Integer, ByVal find As String) As Integer
        For i = start To lv.Items.Count - 1
            If lv.Items(i).Tag Like find Then
                Return i
            End If
        Next

        Return -1
    End Function

End Module
