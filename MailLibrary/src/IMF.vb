''' <summary>
''' 记录了IMF语法中，直接引用的正则表达式。
''' 这些正则表达式都是松散的，不是严格的IMF中的定义，用于快速按段匹配文本的语法。
''' </summary>
Public Class IMF


    ''' <summary>
    ''' Obs（废弃的）的折叠用线性空白。
    ''' </summary>
    Public Const ObsFWS As String = "\s+(\r?\n\s+)*"

    ''' <summary>
    ''' 折叠用线性空白。
    ''' </summary>
    Public Const FWS As String = "((\s*\r?\n)?\s+|\s+(\r?\n\s+)*)"

    ''' <summary>
    ''' Obs（废弃的）未经许可的控制字符。
    ''' </summary>
    ''' <remarks>使用前需要在正则表达式的方括号里使用。</remarks>
    Public Const ObsNO_WS_CTL As String = "\u0001-\u0008\u000B\u000C\u000E-\u001F\u007F"
    ''' <summary>
    ''' Obs（废弃的）注释中的文本。
    ''' </summary>
    ''' <remarks>使用前需要在正则表达式的方括号里使用。</remarks>
    Public Const ObsCTEXT As String = ObsNO_WS_CTL
    ''' <summary>
    ''' 注释中的文本。
    ''' </summary>
    Public Const CTEXT As String = "[\u0021-\u0027\u002A-\u005B\u005D-\u007E\u0001-\u0008\u000B\u000C\u000E-\u001F\u007F]"

End Class
