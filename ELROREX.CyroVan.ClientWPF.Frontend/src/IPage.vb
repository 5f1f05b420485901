''' <summary>A page of the main window; LoadData is called each time it is shown.</summary>
Public Interface IPage
    Function LoadData() As Task(Of Boolean)
End Interface
