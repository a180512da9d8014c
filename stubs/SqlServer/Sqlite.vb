' Stand-in for SQL Server: the calls into Debian's libsqlite3 that hold the stand-in's storage.
Imports System.Runtime.InteropServices

''' <summary>
''' Declares P/Invoke entry points into the native library libsqlite3.so.0, using its UTF-16
''' variants, for opening and closing a database, preparing, stepping and finalizing statements,
''' binding parameters and reading result columns, with the SQLITE_ROW, SQLITE_DONE and
''' SQLITE_TRANSIENT values those calls use.
''' </summary>
Friend Module Sqlite
    Const Kutuphane As String = "libsqlite3.so.0"
    Public Const SQLITE_ROW As Integer = 100
    Public Const SQLITE_DONE As Integer = 101
    Public ReadOnly SQLITE_TRANSIENT As New IntPtr(-1)

    <DllImport(Kutuphane)> Function sqlite3_open16(<MarshalAs(UnmanagedType.LPWStr)> dosya As String, ByRef db As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_close_v2(db As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_busy_timeout(db As IntPtr, ms As Integer) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_errmsg16(db As IntPtr) As IntPtr
    End Function
    <DllImport(Kutuphane)> Function sqlite3_get_autocommit(db As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_changes(db As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_prepare16_v2(db As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> sql As String, bayt As Integer, ByRef stmt As IntPtr, ByRef kalan As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_step(stmt As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_finalize(stmt As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_parameter_count(stmt As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_parameter_name(stmt As IntPtr, sira As Integer) As IntPtr
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_text16(stmt As IntPtr, sira As Integer, <MarshalAs(UnmanagedType.LPWStr)> deger As String, bayt As Integer, yoket As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_int64(stmt As IntPtr, sira As Integer, deger As Long) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_double(stmt As IntPtr, sira As Integer, deger As Double) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_bind_null(stmt As IntPtr, sira As Integer) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_count(stmt As IntPtr) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_name16(stmt As IntPtr, sira As Integer) As IntPtr
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_decltype16(stmt As IntPtr, sira As Integer) As IntPtr
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_type(stmt As IntPtr, sira As Integer) As Integer
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_int64(stmt As IntPtr, sira As Integer) As Long
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_double(stmt As IntPtr, sira As Integer) As Double
    End Function
    <DllImport(Kutuphane)> Function sqlite3_column_text16(stmt As IntPtr, sira As Integer) As IntPtr
    End Function
End Module
