Namespace utils
Public Class PeriodicTable
    ''' <summary>
    ''' Holds the single shared table that every static lookup reads; it stays Nothing until PTable
    ''' is first read, and from then on that same instance is reused.
    ''' </summary>
    Private Shared _pTable As PeriodicTable = Nothing
    ''' <summary>
    ''' Each static lookup goes through this property, so the first lookup pays the cost of building
    ''' all 118 entries.
    ''' </summary>
    Public Shared ReadOnly Property PTable As PeriodicTable
        Get
            ' The instance is built only on first access, and its constructor fills Elements
            ' before the instance is stored, so callers never see an empty table here.
            If _pTable Is Nothing Then _pTable = New PeriodicTable()
            Return _pTable
        End Get
    End Property
    ''' <summary>
    ''' Scans the table in array order and returns the first entry whose Name or Symbol equals the
    ''' argument; for example "C" finds Carbon by symbol and "Carbon" finds it by name.
    ''' </summary>
    Public Shared Function getElement(ByVal element As String) As Element
        For Each e As Element In PTable.Elements
            ' A name must match the spelling stored below exactly, so "Aluminum" matches but
            ' "Aluminium" does not. Both sides of Or are always evaluated.
            If e.Name = element Or e.Symbol = element Then Return e
        Next
        ' Reached when nothing matched, including for an empty string, so callers must check for
        ' Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a list that runs parallel to the input: it has the same length and order, and each
    ''' position holds the matching element or Nothing. Duplicate names give duplicate entries, and
    ''' an empty input gives an empty list.
    ''' </summary>
    Public Shared Function getElements(ByVal elementNames As List(Of String)) As List(Of Element)
        ' Counts how many input names have been handled so far, so that after each name the result
        ' should hold exactly i items.
        Dim i As Integer = 0
        Dim theNames As New List(Of Element)
        For Each s As String In elementNames
            i = i + 1
            ' Uses the same name-or-symbol rule as getElement.
            For Each el As Element In PTable.Elements
                If el.Name = s Or el.Symbol = s Then
                    theNames.Add(el)
                    ' Stops at the first match, so each name adds at most one element and the
                    ' result count can never exceed i.
                    Exit For
                End If
            Next
            ' If no match was added for this name, the count is still one short, so a Nothing is
            ' added as a placeholder. This keeps later positions aligned. For {"O", "Xx", "Fe"},
            ' after "Xx" the count is 1 and i is 2, so Nothing is added and the result is {Oxygen,
            ' Nothing, Iron}.
            If theNames.Count < i Then
                theNames.Add(Nothing)
            End If
        Next
        Return theNames
    End Function
    ''' <summary>
    ''' Each new instance builds its own array. The shared lookups read only the instance held by
    ''' PTable.
    ''' </summary>
    Public Sub New()
        getElements()
    End Sub
    ''' <summary>
    ''' This private overload with no parameters fills the instance's own array. Its name resembles
    ''' the public static lookup, but the two are separate.
    ''' </summary>
    Private Sub getElements()
        ' Entries are listed by their first argument, from 1 to 118 with no gaps, so the entry
        ' with first value n sits at index n - 1. Because the lookups scan in this order, if two
        ' entries were given the same name or symbol, the earlier one would win.
        Elements = {New Element(1, "Hydrogen", "H", 1.008),
                    New Element(2, "Helium", "He", 4.002602),
                    New Element(3, "Lithium", "Li", 6.94),
                    New Element(4, "Beryllium", "Be", 9.0121831),
                    New Element(5, "Boron", "B", 10.81),
                    New Element(6, "Carbon", "C", 12.011),
                    New Element(7, "Nitrogen", "N", 14.007),
                    New Element(8, "Oxygen", "O", 15.999),
                    New Element(9, "Fluorine", "F", 18.998403163),
                    New Element(10, "Neon", "Ne", 20.1797),
                    New Element(11, "Sodium", "Na", 22.98976928),
                    New Element(12, "Magnesium", "Mg", 24.305),
                    New Element(13, "Aluminum", "Al", 26.9815385),
                    New Element(14, "Silicon", "Si", 28.085),
                    New Element(15, "Phosphorus", "P", 30.973761998),
                    New Element(16, "Sulfur", "S", 32.06),
                    New Element(17, "Chlorine", "Cl", 35.45),
                    New Element(18, "Argon", "Ar", 39.948),
                    New Element(19, "Potassium", "K", 39.0983),
                    New Element(20, "Calcium", "Ca", 40.078),
                    New Element(21, "Scandium", "Sc", 44.955908),
                    New Element(22, "Titanium", "Ti", 47.867),
                    New Element(23, "Vanadium", "V", 50.9415),
                    New Element(24, "Chromium", "Cr", 51.9961),
                    New Element(25, "Manganese", "Mn", 54.938044),
                    New Element(26, "Iron", "Fe", 55.845),
                    New Element(27, "Cobalt", "Co", 58.933194),
                    New Element(28, "Nickel", "Ni", 58.6934),
                    New Element(29, "Copper", "Cu", 63.546),
                    New Element(30, "Zinc", "Zn", 65.38),
                    New Element(31, "Gallium", "Ga", 69.723),
                    New Element(32, "Germanium", "Ge", 72.63),
                    New Element(33, "Arsenic", "As", 74.921595),
                    New Element(34, "Selenium", "Se", 78.971),
                    New Element(35, "Bromine", "Br", 79.904),
                    New Element(36, "Krypton", "Kr", 83.798),
                    New Element(37, "Rubidium", "Rb", 85.4678),
                    New Element(38, "Strontium", "Sr", 87.62),
                    New Element(39, "Yttrium", "Y", 88.90584),
                    New Element(40, "Zirconium", "Zr", 91.224),
                    New Element(41, "Niobium", "Nb", 92.90637),
                    New Element(42, "Molybdenum", "Mo", 95.95),
                    New Element(43, "Technetium", "Tc", 97.90721),
                    New Element(44, "Ruthenium", "Ru", 101.07),
                    New Element(45, "Rhodium", "Rh", 102.9055),
                    New Element(46, "Palladium", "Pd", 106.42),
                    New Element(47, "Silver", "Ag", 107.8682),
                    New Element(48, "Cadmium", "Cd", 112.414),
                    New Element(49, "Indium", "In", 114.818),
                    New Element(50, "Tin", "Sn", 118.71),
                    New Element(51, "Antimony", "Sb", 121.76),
                    New Element(52, "Tellurium", "Te", 127.6),
                    New Element(53, "Iodine", "I", 126.90447),
                    New Element(54, "Xenon", "Xe", 131.293),
                    New Element(55, "Cesium", "Cs", 132.90545196),
                    New Element(56, "Barium", "Ba", 137.327),
                    New Element(57, "Lanthanum", "La", 138.90547),
                    New Element(58, "Cerium", "Ce", 140.116),
                    New Element(59, "Praseodymium", "Pr", 140.90766),
                    New Element(60, "Neodymium", "Nd", 144.242),
                    New Element(61, "Promethium", "Pm", 144.91276),
                    New Element(62, "Samarium", "Sm", 150.36),
                    New Element(63, "Europium", "Eu", 151.964),
                    New Element(64, "Gadolinium", "Gd", 157.25),
                    New Element(65, "Terbium", "Tb", 158.92535),
                    New Element(66, "Dysprosium", "Dy", 162.5),
                    New Element(67, "Holmium", "Ho", 164.93033),
                    New Element(68, "Erbium", "Er", 167.259),
                    New Element(69, "Thulium", "Tm", 168.93422),
                    New Element(70, "Ytterbium", "Yb", 173.045),
                    New Element(71, "Lutetium", "Lu", 174.9668),
                    New Element(72, "Hafnium", "Hf", 178.49),
                    New Element(73, "Tantalum", "Ta", 180.94788),
                    New Element(74, "Tungsten", "W", 183.84),
                    New Element(75, "Rhenium", "Re", 186.207),
                    New Element(76, "Osmium", "Os", 190.23),
                    New Element(77, "Iridium", "Ir", 192.217),
                    New Element(78, "Platinum", "Pt", 195.084),
                    New Element(79, "Gold", "Au", 196.966569),
                    New Element(80, "Mercury", "Hg", 200.592),
                    New Element(81, "Thallium", "Tl", 204.38),
                    New Element(82, "Lead", "Pb", 207.2),
                    New Element(83, "Bismuth", "Bi", 208.9804),
                    New Element(84, "Polonium", "Po", 209),
                    New Element(85, "Astatine", "At", 210),
                    New Element(86, "Radon", "Rn", 222),
                    New Element(87, "Francium", "Fr", 223),
                    New Element(88, "Radium", "Ra", 226),
                    New Element(89, "Actinium", "Ac", 227),
                    New Element(90, "Thorium", "Th", 232.0377),
                    New Element(91, "Protactinium", "Pa", 231.03588),
                    New Element(92, "Uranium", "U", 238.02891),
                    New Element(93, "Neptunium", "Np", 237),
                    New Element(94, "Plutonium", "Pu", 244),
                    New Element(95, "Americium", "Am", 243),
                    New Element(96, "Curium", "Cm", 247),
                    New Element(97, "Berkelium", "Bk", 247),
                    New Element(98, "Californium", "Cf", 251),
                    New Element(99, "Einsteinium", "Es", 252),
                    New Element(100, "Fermium", "Fm", 257),
                    New Element(101, "Mendelevium", "Md", 258),
                    New Element(102, "Nobelium", "No", 259),
                    New Element(103, "Lawrencium", "Lr", 262),
                    New Element(104, "Rutherfordium", "Rf", 267),
                    New Element(105, "Dubnium", "Db", 268),
                    New Element(106, "Seaborgium", "Sg", 271),
                    New Element(107, "Bohrium", "Bh", 274),
                    New Element(108, "Hassium", "Hs", 269),
                    New Element(109, "Meitnerium", "Mt", 276),
                    New Element(110, "Darmstadtium", "Ds", 281),
                    New Element(111, "Roentgenium", "Rg", 281),
                    New Element(112, "Copernicium", "Cn", 285),
                    New Element(113, "Nihonium", "Nh", 286),
                    New Element(114, "Flerovium", "Fl", 289),
                    New Element(115, "Moscovium", "Mc", 288),
                    New Element(116, "Livermorium", "Lv", 293),
                    New Element(117, "Tennessine", "Ts", 294),
                    New Element(118, "Oganesson", "Og", 294)}
    End Sub
    ''' <summary>
    ''' This property is public and settable, so assigning a new array on the shared instance
    ''' changes what getElement and getElements return from then on.
    ''' </summary>
    Public Property Elements As Element()
End Class
End Namespace
