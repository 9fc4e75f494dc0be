''' <summary>
''' The framework's own members of the module it shares with the listener
''' (004_UPSQLHL7Listener4/src/modAlraRixCommon.vb is compiled beside this file).
''' </summary>
Partial Module modAlraRixCommon
    ''' <summary>
    ''' The text the listener's keep-alive (test) messages carry.
    ''' </summary>
    Friend Const TESTMESSAGEHANDLE As String = "TEST-EA86F675F0324D979765D6A07C"
    ''' <summary>
    ''' Numbers MSH-10 of the acknowledgements the framework builds.
    ''' </summary>
    Friend MSH10SequenceNumber As New UltraPortThreadSafeSequence(99999)

    ' Sample names for the random test data; each list is keyed 0, 1, 2, ...
    Private Function NamesIntoSortedList(strNames As String) As SortedList
        Dim oList As New SortedList
        For Each strName As String In strNames.Split("|"c)
            oList.Add(oList.Count, strName)
        Next
        Return oList
    End Function
    Friend Function LoadStreetNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("Main|Oak|Pine|Maple|Cedar|Elm|Washington|Lake|Hill|Park|Sunset|Lincoln|Jackson|River|Church")
    End Function
    Friend Function LoadCityNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("Springfield|Riverside|Franklin|Greenville|Bristol|Clinton|Fairview|Salem|Madison|Georgetown|Arlington|Ashland|Dover|Oxford|Milton")
    End Function
    Friend Function LoadFemaleFirstNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("Mary|Patricia|Jennifer|Linda|Elizabeth|Barbara|Susan|Jessica|Sarah|Karen|Nancy|Lisa|Betty|Margaret|Sandra")
    End Function
    Friend Function LoadMaleFirstNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("James|Robert|John|Michael|William|David|Richard|Joseph|Thomas|Charles|Christopher|Daniel|Matthew|Anthony|Mark")
    End Function
    Friend Function LoadFirstNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("James|Mary|Robert|Patricia|John|Jennifer|Michael|Linda|William|Elizabeth|David|Barbara|Richard|Susan|Joseph")
    End Function
    Friend Function LoadLastNamesIntoSortedList() As SortedList
        Return NamesIntoSortedList("Smith|Johnson|Williams|Brown|Jones|Garcia|Miller|Davis|Rodriguez|Martinez|Hernandez|Lopez|Gonzalez|Wilson|Anderson")
    End Function
End Module
