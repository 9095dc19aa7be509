Public Enum CrawlScheduling
    ''' <summary>
    ''' None is zero, so an unset CrawlScheduling field reads as None.
    ''' </summary>
    None
    NoPages
    FirstPageOnly
    FirstAndLastPageOnly
    ''' <summary>
    ''' 全てのページ
    ''' </summary>
    AllPages
End Enum
