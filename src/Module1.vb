' Plays enhanced metafile records one at a time through GDI, skipping layout-setting records and
' everything between the first and second of them; a module counter carries this across callbacks.
Option Strict On
Option Explicit On 
Imports System.Drawing.Imaging
Module Module1
    Private Declare Sub RtlMoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef k As Integer, ByVal lp As Integer, ByVal n As Short)
    Private Declare Auto Function PlayEnhMetaFileRecord Lib "gdi32" (ByVal hdc As Integer, ByVal lpTable As Integer, ByVal lpEMFR As Integer, ByVal nObj As Integer) As Integer
    Public Delegate Function EnhMetaFileProc(ByVal hdc As Integer, ByVal lpTable As Integer, ByVal lpEMFR As Integer, ByVal nObj As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Counts layout records since the last reset; only a value of one suppresses playback.
    ''' </summary>
    Private nLayoutCount As Integer
    Function MyMetaFileProc(ByVal hdc As Integer, ByVal lpTable As Integer, ByVal lpEMFR As Integer, ByVal nObj As Integer, ByVal lParam As Integer) As Integer
        Dim nRecordType As Integer
        Dim nSetLayout As Integer
        Dim RecordName As String
        ' Copies the record's leading four bytes, its type, from the unmanaged pointer.
        Call RtlMoveMemory(nRecordType, lpEMFR, 4)
        RecordName = System.Enum.GetName(GetType(EmfPlusRecordType), nRecordType)
        Select Case RecordName
            Case Is = "EmfMin"
                nLayoutCount = 0
            Case Is = "EmfSetLayout"
                nLayoutCount = nLayoutCount + 1
                nSetLayout = 1
        End Select
        ' Returning nonzero without playing skips the record but keeps enumerating; after the
        ' first SetLayout the count is 1, so records are dropped until a second SetLayout makes it
        ' 2.
        If nLayoutCount = 1 Or nSetLayout = 1 Then
            Return 1
        End If
        Return PlayEnhMetaFileRecord(hdc, lpTable, lpEMFR, nObj)
    End Function
End Module
