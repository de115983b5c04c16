Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports SolidWorks.Interop.sldworks

Namespace MacroSheet.IO
''' <summary>
''' Copies a macro sheet file into and out of a named storage stream inside the active model
''' document.
''' </summary>
Public Class ThirdPartyStorageHandler
    Private Const StorageName As String = "DPSMSLocalMsfFile"

    Private _swModel As ModelDoc2
    Private _comStream As IStream

    ''' <summary>
    ''' Reads the macro sheet stored inside the active model and writes it to a temporary file.
    ''' </summary>
    ''' <param name="tempPathForLocalMacroSheet">Receives the path of the temporary macro sheet file.</param>
    ''' <returns>True if the macro sheet could be written to the temporary file.</returns>
    Friend Function LoadLocalMacroSheet(ByRef tempPathForLocalMacroSheet As String) As Boolean
        _swModel = MacroSheetMain.GetInstance().GetActiveModelDoc()
        ' False opens the existing storage for reading. SaveLocalMacroSheet opens it with True to
        ' write.
        _comStream = CType(_swModel.IGet3rdPartyStorage(StorageName, False), IStream)
        ' A model without a stored macro sheet gives no stream.
        If _comStream Is Nothing Then
            Return False
        End If
        Dim streamStats As STATSTG
        streamStats = New STATSTG()
        ' Flag 1 asks Stat to skip returning the stream name; only the size is needed.
        _comStream.Stat(streamStats, 1)
        ' The array is sized to the stream length. A zero-length stream gives an empty array,
        ' which still becomes a zero-byte file and returns True.
        Dim buffer(CInt(streamStats.cbSize - 1)) As Byte
        _comStream.Read(buffer, CInt(streamStats.cbSize), IntPtr.Zero)

        Dim result As Boolean = False
        Try
            If buffer IsNot Nothing Then
                Dim tempPath As String = Path.GetTempPath()
                ' The path is fixed, so every load overwrites the previous temporary file.
                tempPathForLocalMacroSheet = Path.Combine(tempPath, "TempLocalMacroSheet.msf")
                File.WriteAllBytes(tempPathForLocalMacroSheet, buffer)
                result = True
            End If
        Catch ex As Exception
            MacroSheetLog.WriteLogMessage("Error loading Local MacroSheet", NLog.LogLevel.Error, 0, ex)
        Finally
            ' Storage is released whether or not the file write succeeded.
            _swModel.IRelease3rdPartyStorage(StorageName)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Stores the given macro sheet file inside the active model.
    ''' </summary>
    ''' <param name="msfFilePath">The macro sheet file which should be stored.</param>
    ''' <returns>True if the macro sheet could be stored.</returns>
    Friend Function SaveLocalMacroSheet(ByVal msfFilePath As String) As Boolean
        Dim result As Boolean = False
        ' A missing source file returns False before the model storage is touched.
        If Not File.Exists(msfFilePath) Then
            Return result
        End If

        _swModel = MacroSheetMain.GetInstance().GetActiveModelDoc()
        _comStream = CType(_swModel.IGet3rdPartyStorage(StorageName, True), IStream)
        Try
            Dim fileBytes As Byte() = File.ReadAllBytes(msfFilePath)
            _comStream.Write(fileBytes, fileBytes.Length, IntPtr.Zero)
            result = True
        Catch ex As Exception
            MacroSheetLog.WriteLogMessage("Error Saving Local MacroSheet", NLog.LogLevel.Error, 0, ex)
        Finally
            ' Release happens in Finally so the storage is not left open after a failed read or
            ' write.
            _swModel.IRelease3rdPartyStorage(StorageName)
        End Try
        Return result
    End Function
End Class
End Namespace
