Namespace Common.Memory

    Public Module Memory

        ''' <summary>
        ''' Releases a COM object completely. Nothing, or an object that is not a COM object, is left alone.
        ''' </summary>
        Public Sub ReleaseComObjects(comObject As Object)
            If comObject IsNot Nothing AndAlso Marshal.IsComObject(comObject) Then
                Marshal.FinalReleaseComObject(comObject)
            End If
        End Sub

    End Module

End Namespace

Namespace Common.Conversion

    Public NotInheritable Class LocalSettings

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The number as US text, with '.' as the decimal point and no grouping, whatever the
        ''' local culture (for SQL). Round-trip format, so it reads back as the same Double.
        ''' </summary>
        Public Shared Function LocalDoubleToUSString(value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace

Namespace Common.[String]

    Public Module StringFunctions

        ''' <summary>
        ''' The text after the last separator, e.g. "SDE.Councils" gives "Councils" and
        ''' "db.owner.roads" gives "roads". Text without the separator is returned as it is.
        ''' </summary>
        <Extension()>
        Public Function StripSDE(text As String, separator As Char) As String
            If text Is Nothing Then Return Nothing
            Return text.Substring(text.LastIndexOf(separator) + 1)
        End Function

    End Module

End Namespace

Namespace Common

    Public NotInheritable Class Compression

        Private Sub New()
        End Sub

        Public Shared Function ReadBytesFromFile(sourceFile As FileInfo) As Byte()
            Return File.ReadAllBytes(sourceFile.FullName)
        End Function

    End Class

End Namespace

Namespace Common.IO

    ''' <summary>
    ''' Copies data under an offline folder, keeping each source path below its root:
    ''' /data/roads under /offline goes to /offline/data/roads, C:\data\roads under D:\offline
    ''' goes to D:\offline\data\roads.
    ''' </summary>
    Public NotInheritable Class FileSystem

        Private Shared ReadOnly Separators As Char() = {"\"c, "/"c}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The source folder re-rooted under toDirectory.
        ''' </summary>
        Public Shared Function GetCombinedPath(source As DirectoryInfo, toDirectory As DirectoryInfo) As String
            Return RepathTargetDirectory(source.FullName, toDirectory.FullName)
        End Function

        ''' <summary>
        ''' The source path without its root, appended to toDirectory.
        ''' </summary>
        Public Shared Function RepathTargetDirectory(source As String, toDirectory As String) As String
            Dim relative As String = source.Substring(Path.GetPathRoot(source).Length)
            ' A drive letter is not a root where '/' is the only separator (Windows paths on Mono).
            If relative.Length >= 2 AndAlso relative(1) = ":"c AndAlso Char.IsLetter(relative(0)) Then
                relative = relative.Substring(2)
            End If
            Return Path.Combine(toDirectory, relative.TrimStart(Separators))
        End Function

        ''' <summary>
        ''' Creates targetDirectory if needed and copies the one file into it, overwriting.
        ''' </summary>
        Public Shared Function CopyFileTo(sourceFile As FileInfo, targetDirectory As DirectoryInfo) As FileInfo
            targetDirectory.Create()
            Return sourceFile.CopyTo(Path.Combine(targetDirectory.FullName, sourceFile.Name), True)
        End Function

        ''' <summary>
        ''' Creates targetDirectory if needed and copies into it, overwriting, every file beside
        ''' sourceFile whose name before the first dot is the same (roads.shp, roads.shx,
        ''' roads.dbf, roads.prj, roads.shp.xml).
        ''' </summary>
        Public Shared Sub CopyFiles(sourceFile As FileInfo, targetDirectory As DirectoryInfo)
            targetDirectory.Create()
            Dim baseName As String = NameBeforeFirstDot(sourceFile.Name)
            For Each sibling As FileInfo In sourceFile.Directory.GetFiles()
                If String.Equals(NameBeforeFirstDot(sibling.Name), baseName, StringComparison.OrdinalIgnoreCase) Then
                    sibling.CopyTo(Path.Combine(targetDirectory.FullName, sibling.Name), True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies the source folder's whole tree, overwriting, to
        ''' RepathTargetDirectory(source, toRoot).
        ''' </summary>
        Public Shared Sub CopyDirectoryContents(source As DirectoryInfo, toRoot As DirectoryInfo)
            Dim target As String = RepathTargetDirectory(source.FullName, toRoot.FullName)
            Dim sourcePath As String = source.FullName.TrimEnd(Separators)
            ' Both lists are read before anything is written, so a target inside the source is
            ' not copied into itself again.
            Dim folders As DirectoryInfo() = source.GetDirectories("*", SearchOption.AllDirectories)
            Dim files As FileInfo() = source.GetFiles("*", SearchOption.AllDirectories)

            Directory.CreateDirectory(target)
            For Each folder As DirectoryInfo In folders
                Directory.CreateDirectory(Path.Combine(target, folder.FullName.Substring(sourcePath.Length).TrimStart(Separators)))
            Next
            For Each sourceFile As FileInfo In files
                sourceFile.CopyTo(Path.Combine(target, sourceFile.FullName.Substring(sourcePath.Length).TrimStart(Separators)), True)
            Next
        End Sub

        Private Shared Function NameBeforeFirstDot(name As String) As String
            Dim dot As Integer = name.IndexOf("."c)
            Return If(dot < 0, name, name.Substring(0, dot))
        End Function

    End Class

End Namespace
