Class cSerie

    ''' <summary>
    ''' Titel TvGuide Programm (Breaking Bad)
    ''' </summary>
    Public Property Titel As String = ""
    ''' <summary>
    ''' Titel Episode TvGuide Programm (Face to Face)
    ''' </summary>
    Public Property Episode As String = ""
    ''' <summary>
    ''' The guide's own episode numbering, read according to EpisodeTvGuide_Type ("xmltv_ns" or
    ''' "onscreen").
    ''' </summary>
    Public Property EpisodeTvGuide As String = ""
    Public Property EpisodeTvGuide_Type As String = ""

    Public Property Plot As String = ""
    ''' <summary>
    ''' Zero-based "season.episode." built from SeasonNr and EpisodeNr; it stays empty while no
    ''' episode matched.
    ''' </summary>
    Public Property NameTvGuideNew As String = ""
    Public Property SeasonNr As String = ""
    Public Property EpisodeNr As String = ""
    Public Property Category As New List(Of String)

End Class
