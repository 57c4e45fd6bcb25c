Module ModConstantes

    ''' <summary>
    ''' The debug file that Client.Filedebug writes to; the start opens it.
    ''' </summary>
    Public fDebug As IO.TextWriter

    ' Each entry is a start and a length in the bit string that Client.Detectar_Mensaje6_Filipinas
    ' assembles from a FI 51 message (the received bits with bits 87 to 94 left out).
    Public lstMsj18 As New List(Of Integer()) From {
        New Integer() {6, 32}, New Integer() {87, 93}, New Integer() {180, 27}}

    Public lstMsj19 As New List(Of Integer()) From {
        New Integer() {6, 32}, New Integer() {87, 93}, New Integer() {207, 120}, New Integer() {327, 8},
        New Integer() {419, 30}, New Integer() {449, 4}, New Integer() {186, 1}, New Integer() {453, 1},
        New Integer() {185, 1}}

    Public lstMsj24a As New List(Of Integer()) From {
        New Integer() {6, 32}, New Integer() {207, 120}}

    Public lstMsj24b As New List(Of Integer()) From {
        New Integer() {6, 32}, New Integer() {327, 8}, New Integer() {335, 42}, New Integer() {377, 42},
        New Integer() {419, 30}}

    Public lstMsj06 As New List(Of Integer()) From {
        New Integer() {0, 6}, New Integer() {6, 2}, New Integer() {8, 30}, New Integer() {38, 2},
        New Integer() {40, 30}, New Integer() {70, 1}, New Integer() {71, 1}, New Integer() {454, 8},
        New Integer() {462, 8}, New Integer() {470, 8}, New Integer() {478, 8}, New Integer() {486, 8}}

End Module
