Partial Public Module mdlGProc

    ''' <summary>ToDoTable.EntryType of a task linked to a client or a project (the numbers the pages pass to the task window).</summary>
    Public Enum enTasksEntryType
        Client = 2
        Project = 3
    End Enum

End Module
