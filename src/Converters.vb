' WPF value converters that turn a Boolean or a TddStatus into a background brush and back again.
' The transmit and receive converters double as markup extensions, so XAML can name them inline.
' The TDD converter is a plain converter, so XAML has to create it as a resource. Each ConvertBack
' recognises a status only by matching the identity of the shared Brushes instances.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' ProvideValue returns the instance itself, so each XAML use builds one converter and binds to it
''' directly.
''' </summary>
Public Class BoolToTXBkGdConverter
    Inherits Windows.Markup.MarkupExtension
    Implements IValueConverter

    ''' <summary>
    ''' Lets the XAML name the converter as a markup extension.
    ''' </summary>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return Me
    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim rv As Object

        ' The Object is converted to Boolean at run time. True always means SpringGreen, whatever
        ' the parameter says.
        If value Then
            rv = Brushes.SpringGreen
        Else ' false or be ignored
            ' A missing parameter converts to FDD and gives White; any other band type gives
            ' LightBlue.
            If CByte(parameter) = BandType.FDD Then
                rv = Brushes.White
            Else
                rv = Brushes.LightBlue
            End If
        End If

        Return rv
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim rv As Object
        Dim v As SolidColorBrush = value

        ' This is a reference comparison against the shared SpringGreen brush, so a separately
        ' created green brush gives False. White and LightBlue both map to False, so the band type
        ' is lost on the way back.
        If v Is Brushes.SpringGreen Then
            rv = True
        Else
            rv = False
        End If

        Return rv
    End Function
End Class

Public Class BoolToRXBkGdConverter
    Inherits Windows.Markup.MarkupExtension
    Implements IValueConverter

    ''' <summary>
    ''' Lets the XAML name the converter as a markup extension.
    ''' </summary>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return Me
    End Function

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim rv As Object

        If value Then
            rv = Brushes.SpringGreen
        Else ' false or be ignored

            ' The receive side has no band distinction: every non-true value gives Transparent.
            rv = Brushes.Transparent

        End If

        Return rv
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim rv As Object
        Dim v As SolidColorBrush = value

        If v Is Brushes.SpringGreen Then
            rv = True
        Else
            rv = False
        End If

        Return rv
    End Function
End Class

''' <summary>
''' Each status gets its own brush. TXRX (2) gives SpringGreen, RX (1) gives LightSeaGreen, and OFF
''' or any other value gives LightBlue.
''' </summary>
Public Class BoolToTddBkGdConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim rv As Object
        Dim i As TddStatus = value

        Select Case i
            Case TddStatus.TXRX
                rv = Brushes.SpringGreen
            Case TddStatus.RX
                rv = Brushes.LightSeaGreen
            Case Else
                rv = Brushes.LightBlue
        End Select

        Return rv
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim rv As Object
        Dim v As SolidColorBrush = value

        ' This mirrors Convert, so all three statuses survive a round trip. Any unrecognised brush
        ' becomes OFF.
        If v Is Brushes.SpringGreen Then
            rv = TddStatus.TXRX
        ElseIf v Is Brushes.LightSeaGreen Then
            rv = TddStatus.RX
        Else
            rv = TddStatus.OFF
        End If

        Return rv
    End Function
End Class
