Option Strict Off
Option Explicit On

Imports System.Drawing

Namespace My.Resources

    ''' <summary>
    ''' The ribbon's icons: blank 30 x 30 placeholders.
    ''' </summary>
    Friend Module Resources

        Private Function Blank() As Bitmap
            Return New Bitmap(30, 30)
        End Function

        Friend ReadOnly Property icons8_about_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_create_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_search_property_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_binoculars_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_alarm_clock_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_currency_exchange_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_calculator_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_info_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property icons8_next_30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
    End Module
End Namespace
