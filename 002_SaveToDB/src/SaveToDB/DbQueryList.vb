' Keeps a case-insensitive cache of database object descriptions for each workbook, with one entry
' per connection and query list, keyed by server type, server, database and list name.
' GetObjectList fills an entry from the workbook's saved copy the first time it is requested.
' Later calls return that same list without reading it again. ReloadQueryList fetches a fresh list
' from the database, saves it into the workbook and then overwrites the cached entry through
' ReloadObjectList, so the saved copy and the memory copy hold the same objects. GetObjectInfo
' looks single objects up in that cache.
Imports System.Globalization
Imports Galtario.Core
Imports Galtario.Data
Imports Microsoft.Office.Interop.Excel

Namespace SaveToDB

    Friend NotInheritable Class DbQueryList

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Joins the four parts with single spaces using invariant formatting, so connections that
        ''' differ only in server type or database get separate cache entries.
        ''' </summary>
        Private Shared Function DataKey(ByVal connection As DbObjectConnection, ByVal queryList As String) As String
            With connection
                Return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", .Provider.Server.ServerType, .Server, .Database, queryList)
            End With
        End Function

        ''' <summary>
        ''' Shows a failed load's message in a warning box instead of returning it; the result is
        ''' the same as the four-argument overload.
        ''' </summary>
        Friend Shared Function ReloadQueryList(ByVal wb As Workbook, ByVal connection As DbObjectConnection, ByVal queryList As String) As Boolean
            Dim message As String = Nothing
            ReloadQueryList = ReloadQueryList(wb, connection, queryList, message)
            If Not String.IsNullOrEmpty(message) Then
                MsgBox(message, MsgBoxStyle.Exclamation)
            End If
        End Function

        ''' <summary>
        ''' When the database load fails, this returns False and sets message to the loader's last
        ''' message, and neither the saved copy nor the cache is touched. On success the list is
        ''' written to the workbook first, and then the cache is replaced with the same list.
        ''' </summary>
        Friend Shared Function ReloadQueryList(ByVal wb As Workbook, ByVal connection As DbObjectConnection, ByVal queryList As String, ByRef message As String) As Boolean

            ' load object list, save it and replace the latest version in memory
            Dim workbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim objectList As New List(Of IDbObjectInfo)

            If DbLoader.LoadObjects(connection, queryList, objectList, workbook.DataLanguage) Then
                DbSaver.SaveObjects(wb, connection, queryList, objectList)
                ReloadObjectList(wb, connection, queryList, objectList)
                Return True
            Else
                message = DbLoader.LastMessage()
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True with the existing cached list. Otherwise it creates an empty list,
        ''' registers it in the workbook's cache and returns False, so the caller is expected to
        ''' fill it.
        ''' </summary>
        Private Shared Function GetBaseList(ByVal wb As Workbook, ByVal connection As DbObjectConnection, ByVal queryList As String, ByRef list As SortedList(Of String, DbObjectInfo)) As Boolean

            Dim workbook As DbWorkbook = DbApplication.GetDbWorkbook(wb)
            Dim key As String = DataKey(connection, queryList)

            If workbook.DbQueryLists.TryGetValue(key, list) Then
                Return True
            Else
                list = New SortedList(Of String, DbObjectInfo)(StringComparer.OrdinalIgnoreCase)
                workbook.DbQueryLists.Add(key, list)
                Return False
            End If

        End Function

        ''' <summary>
        ''' An existing entry is cleared and refilled in place, so anyone already holding that list
        ''' object sees the new contents.
        ''' </summary>
        Friend Shared Sub ReloadObjectList(ByVal wb As Workbook, _
            ByVal connection As DbObjectConnection, ByVal queryList As String, _
            ByVal objectList As ICollection(Of IDbObjectInfo))
            Dim list As SortedList(Of String, DbObjectInfo) = Nothing
            If GetBaseList(wb, connection, queryList, list) Then list.Clear()
            Dim queryObject As String
            Dim server As DbServer = connection.Provider.Server
            ' Each item is cast to DbObjectInfo. Items whose schema and name give the same query
            ' object name overwrite each other, and the last one wins.
            For Each oi As DbObjectInfo In objectList
                queryObject = server.GetQueryObject(oi.ObjectSchema, oi.ObjectName)
                list(queryObject) = oi
            Next
        End Sub

        Friend Shared Function GetObjectList(ByVal wb As Workbook, _
            ByVal connection As DbObjectConnection, ByVal queryList As String) _
            As SortedList(Of String, DbObjectInfo)

            Dim list As SortedList(Of String, DbObjectInfo) = Nothing

            ' Only a newly created entry is filled from the workbook. Later calls return the
            ' cached list until ReloadObjectList replaces its contents.
            If Not GetBaseList(wb, connection, queryList, list) Then
                ' load the info objects only if it is the first time, as coming from the Excel sheet
                Dim objectList As New List(Of DbObjectInfo)
                DbSaver.LoadObjects(wb, connection, queryList, objectList)
                Dim queryObject As String
                Dim server As DbServer = connection.Provider.Server
                For oi As Integer = 0 To objectList.Count - 1
                    queryObject = server.GetQueryObject(objectList(oi).ObjectSchema, objectList(oi).ObjectName)
                    ' Objects whose query object name comes back empty are left out rather than
                    ' stored under an empty key.
                    If Not String.IsNullOrEmpty(queryObject) Then
                        list(queryObject) = objectList(oi)
                    End If
                Next
            End If

            Return list

        End Function

        Friend Shared Function GetObjectInfo(ByVal wb As Workbook, _
            ByVal connection As DbObjectConnection, ByVal queryList As String, _
            ByVal queryObject As String) As DbObjectInfo

            ' An empty or missing name returns Nothing without creating or filling a cache entry.
            If String.IsNullOrEmpty(queryObject) Then Return Nothing

            ' try to match
            Dim oi As SortedList(Of String, DbObjectInfo) = GetObjectList(wb, connection, queryList)
            Dim schemaObject As DbObjectInfo = Nothing

            ' The match ignores case because of the cache's comparer; an unknown name returns
            ' Nothing.
            If oi.TryGetValue(queryObject, schemaObject) Then
                Return schemaObject
            Else
                Return Nothing
            End If

        End Function

    End Class

End Namespace
