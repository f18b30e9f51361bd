' Stand-in del componente hoteleriaPRO del ERP: disponibilidad de habitaciones por noche (Habitacion menos
' las reservaciones vigentes), precio de la estancia con la tarifa del producto del tipo de habitación
' (Pr_Precio_1 por noche, Pr_Precio_2 por persona extra y noche) y registro de reservaciones (Reservacion).
Namespace hoteleriaPRO

    Public Class Hoteleria

        Public Property [Error] As String = ""
        Public Property TipoCambioTarifa As Double = 1
        Public Property MonedaTarifa As String = ""

        ''' <summary>Habitaciones libres la noche de Fecha, filtradas por habitación, tipo y área ("" = todas),
        ''' sin contar la reservación indicada (0 = ninguna).</summary>
        Public Function Get_Disponibilidad(Fecha As Date, Reservacion As Long, Habitacion As String, TipoHabitacion As String, Area As String) As Long
            Return CLng(Leer("SELECT COUNT(*) FROM Habitacion WHERE Es_Cve_Estado <> 'BA' AND (@p0 = '' OR Hb_Cve_Habitacion = @p0) AND " &
                             "(@p1 = '' OR Th_Cve_Tipo_Habitacion = @p1) AND (@p2 = '' OR Ah_Cve_Area_Habitacion = @p2) AND Hb_Cve_Habitacion NOT IN " &
                             "(SELECT Hb_Cve_Habitacion FROM Reservacion WHERE Es_Cve_Estado <> 'CA' AND Rv_Folio <> @p3 AND Rv_Fecha_Inicio <= @p4 AND Rv_Fecha_Final > @p4)",
                             Habitacion, TipoHabitacion, Area, CStr(Reservacion), Format(Fecha, "yyyy-MM-dd"))(0))
        End Function

        ''' <summary>Precio de la estancia de FechaInicio a FechaFinal; devuelve la tarifa y el número de personas
        ''' extra y la moneda de la tarifa.</summary>
        Public Function Get_Precio_Temporada(Habitacion As String, FechaInicio As Date, FechaFinal As Date, Adultos As Short, Menores As Short, Descuento As Double,
                                             ByRef TarifaPersonaExtra As Double, ByRef NumeroPersonasExtra As Double, ByRef Moneda As String,
                                             Fecha As Date, TipoCambio As Double) As Double
            Dim T() As Object = Leer("SELECT Pr_Precio_1, Pr_Precio_2, Th_Num_Personas, Pr_Moneda FROM Habitacion " &
                                     "INNER JOIN Tipo_Habitacion ON Habitacion.Th_Cve_Tipo_Habitacion = Tipo_Habitacion.Th_Cve_Tipo_Habitacion " &
                                     "INNER JOIN Producto ON Tipo_Habitacion.Pr_Cve_Producto = Producto.Pr_Cve_Producto WHERE Hb_Cve_Habitacion = @p0", Habitacion)
            If T Is Nothing Then Return 0
            Dim Noches As Long = Math.Max(1, DateDiff(DateInterval.Day, FechaInicio, FechaFinal))
            TarifaPersonaExtra = CDbl(T(1))
            NumeroPersonasExtra = Math.Max(0, Adultos + Menores - CInt(T(2)))
            Moneda = T(3).ToString
            MonedaTarifa = Moneda
            TipoCambioTarifa = TipoCambio
            Return Noches * (CDbl(T(0)) + NumeroPersonasExtra * TarifaPersonaExtra) * (1 - Descuento / 100)
        End Function

        Public Function Reservar(Folio As String, Habitacion As String, Cliente As String, FechaInicio As Date, FechaFinal As Date, Adultos As Short, Menores As Short) As Boolean
            Try
                If Not Existe("Cliente", "Cl_Cve_Cliente", Cliente) Then
                    [Error] = "EL CLIENTE: " & Cliente & ", NO EXISTE"
                    Return False
                End If
                Dim Noche As Date = FechaInicio
                Do
                    If Get_Disponibilidad(Noche, 0, Habitacion, "", "") < 1 Then
                        [Error] = "LA HABITACION: " & Habitacion & ", NO ESTA DISPONIBLE EL " & Format(Noche, "yyyy-MM-dd")
                        Return False
                    End If
                    Noche = Noche.AddDays(1)
                Loop While Noche < FechaFinal
                Dim Extra, Personas As Double
                Dim Moneda As String = ""
                Dim Importe As Double = Get_Precio_Temporada(Habitacion, FechaInicio, FechaFinal, Adultos, Menores, 0, Extra, Personas, Moneda, Now, 1)
                Ejecutar("INSERT INTO Reservacion (Rv_Folio, Hb_Cve_Habitacion, Cl_Cve_Cliente, Rv_Fecha_Inicio, Rv_Fecha_Final, Rv_Adultos, Rv_Menores, Rv_Importe, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 'AC', @p8, GETDATE())",
                         Folio, Habitacion, Cliente, Format(FechaInicio, "yyyy-MM-dd"), Format(FechaFinal, "yyyy-MM-dd"), Adultos, Menores, Importe, Operador())
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
