' Stand-in for SA2001 (the modelling program; not the real library): its diagram renderer, which draws
' plain boxes and names.
Imports <xmlns="http://www.w3.org/2000/svg">

Namespace SA2001

    Friend Module Svg
        ' The diagram as SVG: its name, then each symbol as a box of its type's size and fill colour with its name, four to a row.
        Friend Function RenderSvg(ByVal store As Store, ByVal diagram As Rec) As String
            Dim symbols As List(Of Rec) = store.SymbolsOf(diagram)
            Return (<svg width="740" height=<%= 60 + ((symbols.Count + 3) \ 4) * 120 %>>
                        <title><%= diagram.Name %></title>
                        <text x="20" y="24" font-size="14"><%= diagram.Name %></text>
                        <%= From i In Enumerable.Range(0, symbols.Count)
                            Let s = symbols(i), m = s.Meta, x = 20 + (i Mod 4) * 180, y = 40 + (i \ 4) * 120
                            Select <g id=<%= "symbol" & s.Id %>>
                                       <rect x=<%= x %> y=<%= y %> width=<%= m.Width %> height=<%= m.Height %> fill=<%= Colour(m.FillColour) %> stroke="black"/>
                                       <text x=<%= x + m.Width \ 2 %> y=<%= y + m.Height \ 2 + 4 %> text-anchor="middle" font-size="10"><%= s.Name %></text>
                                   </g> %>
                    </svg>).ToString()
        End Function

        ' A colour value (red in the low byte) as #RRGGBB.
        Private Function Colour(ByVal value As Integer) As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}", value And 255, (value >> 8) And 255, (value >> 16) And 255)
        End Function
    End Module

End Namespace
