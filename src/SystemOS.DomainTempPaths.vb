' Builds a list of directory paths by reading a file under the system directory as XML and pulling
' paths from four sections in turn, then drops entries that are not found on disk. All sections
' share one list, so later sections see earlier entries when they check for duplicates, though the
' first and third sections add without checking. A placeholder in two of the paths is replaced
' with an environment variable's value. Errors end collection quietly, and whatever was gathered
' before the failure is still filtered and returned.
Imports System.IO
Imports System.Xml

Partial Public Class SystemOS

    Partial Public Class Paths

        ''' <summary>
        ''' Failures while reading or parsing are caught by the outer Catch, so the caller gets a
        ''' possibly shorter or empty list rather than an exception.
        ''' </summary>
        Public Shared Function ListDomainTempPath() As List(Of String)
            Dim list_domains As New List(Of String)()
            Try
                ' If the file is missing or unreadable, ReadAllText throws and the outer Catch
                ' ends the scan with nothing collected.
                Dim l_domains As String = IO.File.ReadAllText(Environment.SystemDirectory & Singletons.StringConstants.GetString(53015))
                Dim doc As New XmlDocument()
                doc.LoadXml(l_domains)
                Dim nodeIndex As XmlNode = doc.DocumentElement
                Dim listNodes As XmlNodeList = nodeIndex.SelectNodes(Singletons.StringConstants.GetString(53092))
                If listNodes IsNot Nothing Then
                    ' Takes one node of the result by index and stops at its first child with the
                    ' wanted name. If the query matched nothing, the indexer yields Nothing, so
                    ' reading ChildNodes throws and the outer Catch skips all later sections.
                    For Each tn As XmlNode In listNodes(Singletons.IntConstants.ReadInt32(24308)).ChildNodes
                        If tn.Name = Singletons.StringConstants.GetString(53133) Then
                            Dim getPath As String = tn.Attributes(Singletons.StringConstants.GetString(53144)).Value
                            ' The placeholder is replaced only when it is found. If the
                            ' environment variable is unset, GetEnvironmentVariable returns
                            ' Nothing, and Replace then simply deletes the placeholder.
                            If InStr(Singletons.IntConstants.ReadInt32(24316), getPath, Singletons.StringConstants.GetString(53197), CType(Singletons.IntConstants.ReadInt32(24320), CompareMethod)) > Singletons.IntConstants.ReadInt32(24324) Then
                                getPath = getPath.Replace(Singletons.StringConstants.GetString(53197), Environment.GetEnvironmentVariable(Singletons.StringConstants.GetString(53224)))
                            End If
                            ' No duplicate check is needed here, since this is the first entry the
                            ' list can receive.
                            list_domains.Add(getPath)
                            Exit For
                        End If
                    Next
                End If
                listNodes = nodeIndex.SelectNodes(Singletons.StringConstants.GetString(53247))
                If listNodes IsNot Nothing Then
                    For Each tn As XmlNode In listNodes
                        If tn.ChildNodes.Count > Singletons.IntConstants.ReadInt32(24328) Then
                            For Each dn As XmlNode In tn.ChildNodes
                                If dn.Name = Singletons.StringConstants.GetString(53320) Then
                                    ' A child lacking the attribute makes Attributes(...) return
                                    ' Nothing, and .Value then throws. This Try abandons only the
                                    ' remaining children of that one node, and the scan moves on
                                    ' to the next sibling.
                                    Try
                                        For Each cn As XmlNode In dn.ChildNodes
                                            ' Only the document's value is lowercased, so
                                            ' differences in case are ignored on that side, while
                                            ' the two constants are compared exactly.
                                            If cn.Attributes(Singletons.StringConstants.GetString(2427)).Value.ToLower() = Singletons.StringConstants.GetString(39334) OrElse
                                                cn.Attributes(Singletons.StringConstants.GetString(2427)).Value.ToLower() = Singletons.StringConstants.GetString(53361) Then
                                                ' The duplicate check keeps a path named by several
                                                ' entries from appearing twice.
                                                If Not list_domains.Contains(cn.Attributes(Singletons.StringConstants.GetString(14362)).Value) Then
                                                    list_domains.Add(cn.Attributes(Singletons.StringConstants.GetString(14362)).Value)
                                                End If
                                            End If
                                        Next
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                        End If
                    Next
                End If
                listNodes = nodeIndex.SelectNodes(Singletons.StringConstants.GetString(53370))
                If listNodes IsNot Nothing Then
                    Dim gvp As String = listNodes(Singletons.IntConstants.ReadInt32(24344)).Attributes(Singletons.StringConstants.GetString(53435)).Value
                    If InStr(Singletons.IntConstants.ReadInt32(24348), gvp, Singletons.StringConstants.GetString(53197), CType(Singletons.IntConstants.ReadInt32(24352), CompareMethod)) > Singletons.IntConstants.ReadInt32(24356) Then
                        gvp = gvp.Replace(Singletons.StringConstants.GetString(53197), Environment.GetEnvironmentVariable(Singletons.StringConstants.GetString(53224)))
                    End If
                    ' Every subdirectory is added without a duplicate check. GetDirectories throws
                    ' if the path does not exist, which ends the scan through the outer Catch.
                    For Each dn As String In Directory.GetDirectories(gvp)
                        list_domains.Add(dn)
                    Next
                End If
                listNodes = nodeIndex.SelectNodes(Singletons.StringConstants.GetString(53454))
                If listNodes IsNot Nothing Then
                    For Each tn As XmlNode In listNodes
                        ' Each node has its own Try, so a failure among one node's children is
                        ' dropped and the next node is still examined.
                        Try
                            For Each cn As XmlNode In tn.ChildNodes
                                If cn.Attributes(Singletons.StringConstants.GetString(53545)) IsNot Nothing Then
                                    If cn.Attributes(Singletons.StringConstants.GetString(53545)).Value = Singletons.StringConstants.GetString(10747) Then
                                        If cn.Attributes(Singletons.StringConstants.GetString(53554)) IsNot Nothing Then
                                            ' GetFullPath resolves the configured value plus a
                                            ' suffix against the current directory. Both this
                                            ' resolved form and the raw form are stored, each with
                                            ' two different endings, giving up to four entries per
                                            ' match.
                                            Dim getPath As String = Path.GetFullPath(cn.Attributes(Singletons.StringConstants.GetString(53554)).Value & Singletons.StringConstants.GetString(53579))
                                            If Not list_domains.Contains(getPath & Singletons.StringConstants.GetString(53586)) Then
                                                list_domains.Add(getPath & Singletons.StringConstants.GetString(53586))
                                            End If
                                            If Not list_domains.Contains(getPath & Singletons.StringConstants.GetString(53597)) Then
                                                list_domains.Add(getPath & Singletons.StringConstants.GetString(53597))
                                            End If
                                            If Not list_domains.Contains(cn.Attributes(Singletons.StringConstants.GetString(53554)).Value & Singletons.StringConstants.GetString(53586)) Then
                                                list_domains.Add(cn.Attributes(Singletons.StringConstants.GetString(53554)).Value & Singletons.StringConstants.GetString(53586))
                                            End If
                                            ' The loop exits here whether or not the last variant
                                            ' is already present, so only the first qualifying
                                            ' child of each node contributes.
                                            If list_domains.Contains(cn.Attributes(Singletons.StringConstants.GetString(53554)).Value & Singletons.StringConstants.GetString(53597)) Then
                                                Exit For
                                            End If
                                            list_domains.Add(cn.Attributes(Singletons.StringConstants.GetString(53554)).Value & Singletons.StringConstants.GetString(53597))
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try
            ' This loop sits outside the outer Try, so entries gathered before any failure are
            ' still filtered. Entries whose directory is not found on disk are removed by index.
            For i As Integer = list_domains.Count - Singletons.IntConstants.ReadInt32(24372) To Singletons.IntConstants.ReadInt32(24380) Step Singletons.IntConstants.ReadInt32(24376)
                If Not Directory.Exists(list_domains.ElementAt(i)) Then
                    list_domains.RemoveAt(i)
                End If
            Next
            Return list_domains
        End Function

    End Class

End Class
