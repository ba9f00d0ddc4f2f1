Imports System.Collections.ObjectModel
Imports ICSharpCode.SharpZipLib.Zip

Namespace Global.LANSALOR.Shared

    Public Class ZipClass

        Public Enum EnumObjTypes
            Folder
            File
        End Enum

        Public Class objectFileOrFolder
            Public Type As EnumObjTypes
            Public PathWithoutParentDirec As String
        End Class

        Public Class CollectionOfFiles
            Inherits Collection(Of objectFileOrFolder)
        End Class

        ''' <summary>
        ''' Extracts every entry of the archive, with its folders, under targetFolder.
        ''' </summary>
        Public Sub UnZipThisFile(ByVal zipFile As String, ByVal targetFolder As String)
            ' The null filter passed to SharpZipLib's FastZip selects every entry, and the
            ' archive's directories are recreated under targetFolder. If the zip file cannot be
            ' opened, the library throws to the caller.
            Call New FastZip().ExtractZip(zipFile, targetFolder, Nothing)
        End Sub

    End Class

End Namespace
