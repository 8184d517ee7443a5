''' <summary>
''' Exposes the IPAT screen palette as named colors that each forward to the shared Theme on every
''' read, so nothing is cached and callers get whatever Theme returns at that moment. Several names
''' share one source: AccentDeep returns the same AccentColor as Accent, BtnBg the same PanelColor
''' as Panel, and BtnBorder the same BorderColor as Border. Inset maps to RaisedColor, TextSub to
''' DimColor and TextDim to FaintColor. InsetDeep is the only derived value, produced by Theme.Blend
''' from the background and panel colors with a factor of 0.5.
''' </summary>
Friend Module IpatTheme

    Public ReadOnly Property Bg As Color
        Get
            Return Theme.BgColor
        End Get
    End Property

    Public ReadOnly Property Panel As Color
        Get
            Return Theme.PanelColor
        End Get
    End Property

    Public ReadOnly Property Inset As Color
        Get
            Return Theme.RaisedColor
        End Get
    End Property

    Public ReadOnly Property InsetDeep As Color
        Get
            Return Theme.Blend(Theme.BgColor, Theme.PanelColor, 0.5)
        End Get
    End Property

    Public ReadOnly Property Border As Color
        Get
            Return Theme.BorderColor
        End Get
    End Property

    Public ReadOnly Property Text As Color
        Get
            Return Theme.TextColor
        End Get
    End Property

    Public ReadOnly Property TextSub As Color
        Get
            Return Theme.DimColor
        End Get
    End Property

    Public ReadOnly Property TextDim As Color
        Get
            Return Theme.FaintColor
        End Get
    End Property

    Public ReadOnly Property Accent As Color
        Get
            Return Theme.AccentColor
        End Get
    End Property

    Public ReadOnly Property AccentDeep As Color
        Get
            Return Theme.AccentColor
        End Get
    End Property

    Public ReadOnly Property Blue As Color
        Get
            Return Theme.BlueColor
        End Get
    End Property

    Public ReadOnly Property Amber As Color
        Get
            Return Theme.AmberColor
        End Get
    End Property

    Public ReadOnly Property Red As Color
        Get
            Return Theme.RedColor
        End Get
    End Property

    Public ReadOnly Property BtnBg As Color
        Get
            Return Theme.PanelColor
        End Get
    End Property

    Public ReadOnly Property BtnBorder As Color
        Get
            Return Theme.BorderColor
        End Get
    End Property

End Module
