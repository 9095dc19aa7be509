''' <summary>
''' Three crawl interval choices; None, having no explicit value, is zero.
''' </summary>
Public Enum CrawlInterval
    None

    Normal

    [Long]
End Enum
