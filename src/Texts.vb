''' <summary>
''' The palette's texts and constants.
''' </summary>
Public Module Texts
    Public Const sSEMPTY As String = ""
    Public Const sModelName As String = "Model"
    Public Const sFenrotorWarning As String = "Layouts"
    Public Const sSeparator As String = ";"
    ''' <summary>
    ''' Ends a sentence and starts a new line, for messages built from several texts.
    ''' </summary>
    Public Const sDotCrlf As String = "." & vbCrLf
    ''' <summary>
    ''' Begins with the directory separator so it can be appended straight to a folder path, as in
    ''' folder &amp; sManual.
    ''' </summary>
    Public ReadOnly sManual As String = IO.Path.DirectorySeparatorChar & "LayoutsManual.txt"

    ' Status bar: "N layouts, M hidden".
    Public Const sLayoutsMid As String = " layouts, "
    Public Const sHidden As String = " hidden"

    ' Edit link.
    Public Const sEdit As String = "Edit"
    Public Const sDone As String = "Done"

    ' Command line.
    Public Const sCurLay As String = "Current layout: "
    Public Const sNewLayout As String = "New layout: "
    Public Const sDeletedLayout As String = "Deleted layout: "

    ' Rename, delete and add errors.
    Public Const sModErr1 As String = "The layout name """
    ''' <summary>
    ''' sErr2 and sErr3 close the quote that sModErr1 opens around the name, as in sModErr1 &amp;
    ''' "A" &amp; sErr3, which gives: The layout name "A" already exists.
    ''' </summary>
    Public Const sErr2 As String = """ is not valid."
    Public Const sErr3 As String = """ already exists."
    Public Const sDeleteRefused As String = "These layouts could not be deleted (a drawing keeps at least one paper layout):"
    ''' <summary>
    ''' Starts each line of the list that follows sDeleteRefused, giving one "- name" line per
    ''' refused layout.
    ''' </summary>
    Public Const sErasErr1 As String = vbCrLf & "- "
    Public Const sAddErr1 As String = "A drawing can hold no more than 256 layouts."

    ' New layout names: a name that ends in a space or hyphen takes the number directly.
    Public Const sLayNameNone As String = "Layout"
    Public Const sNumberSeparator As String = "-"
    Public Const sEndsWithHyphen As String = "*-"
    ''' <summary>
    ''' The leading asterisk stands for any text, so these two read as "ends with a hyphen" and
    ''' "ends with a space", matching the rule above.
    ''' </summary>
    Public Const sEndsWithSpace As String = "* "

    ' Filters and the context menu.
    Public Const sFilterDefaultName As String = "*"
    ''' <summary>
    ''' The angle brackets set this name apart from the pattern filters typed by the user.
    ''' </summary>
    Public Const sFilterVisibleName As String = "<visible>"
    Public Const sFilterNameAll As String = "All"
    Public Const sFilterNameVis As String = "Visible"
    Public Const sNewFilterItem As String = "New filter..."
    ''' <summary>
    ''' Ends in a line break so that a prompt such as sFiltInput can follow on its own line.
    ''' </summary>
    Public Const sNewFilter As String = "New filter" & vbCrLf
    Public Const sFiltInput As String = "Comma-separated name patterns:"
    Public Const sSortByOrder As String = "Sort by tab order"
    Public Const sSortByName As String = "Sort by name"
    Public Const sSortReverse As String = "Sort by name, reversed"
    Public Const sAggiorna As String = "Refresh"
    Public Const sSaveTabOrder As String = "Save tab order"
    Public Const sHelp As String = "Help"
End Module
