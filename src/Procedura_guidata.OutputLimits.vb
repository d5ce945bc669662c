' Keeps the scale start, scale end and fault value of three outputs in step with their
' NumericUpDown controls, and derives test output values from normalized settings. Each
' ValueChanged handler copies control values into the out1/out2/out3 fields. The limit checks fall
' back to a -10 to 10 span and call a setStato method when start exceeds end. setOutputRanges
' picks each output's control range from an integer array and pushes the stored fields back into
' the controls through adattaValore. The shared handlersEnabled flag stops the handlers from
' running while setOutputRanges changes controls from code.
Partial Public Class Procedura_guidata
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The components list is released only on an explicit dispose, not when called from a
        ' finalizer.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form is disposed in both cases, after the components.
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form

#Region "Variables"
    ' employ double, not possible to store values smaller than 0,1 in Numeric Up Down



#End Region

#Region "Private methods"

#Region "Limit control"


    ''' <summary>
    ''' Reads the pair from the controls only; the controls themselves are never changed here. The
    ''' test is strict, so equal start and end are accepted. Example: start 5 and end 2 store -10
    ''' and 10 in the fields and call setStato3.
    ''' </summary>
    Private Sub checkOut1Limit()
        If (numOut1inizioScala.Value > numOut1fondoScala.Value) Then
            out1VinizioScala = -10.0
            out1VfineScala = 10.0
            setStato3()


        Else
            out1VinizioScala = CDbl(numOut1inizioScala.Value)
            out1VfineScala = CDbl(numOut1fondoScala.Value)

        End If

    End Sub


    ''' <summary>
    ''' Same rule as output 1, but the fallback calls setStato4, which is also called when the
    ''' output 2 type changes.
    ''' </summary>
    Private Sub checkOut2Limit()
        If (numOut2inizioScala.Value > numOut2fondoScala.Value) Then
            out2VinizioScala = -10.0
            out2VfineScala = 10.0
            setStato4()

        Else
            out2VinizioScala = CDbl(numOut2inizioScala.Value)
            out2VfineScala = CDbl(numOut2fondoScala.Value)

        End If

    End Sub

    ''' <summary>
    ''' Same rule for output 3, with setStato5 on the fallback path.
    ''' </summary>
    Private Sub checkOut3Limit()
        If (numOut3inizioScala.Value > numOut3fondoScala.Value) Then
            out3VinizioScala = -10.0
            out3VfineScala = 10.0
            setStato5()


        Else
            out3VinizioScala = CDbl(numOut3inizioScala.Value)
            out3VfineScala = CDbl(numOut3fondoScala.Value)

        End If

    End Sub
#End Region

#Region "Event Listener"

    Private Sub numOut1inizioScala_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut1inizioScala.ValueChanged

        ' handlersEnabled is False while setOutputRanges rewrites Minimum, Maximum and Value, so
        ' those changes from code do not rerun the check.
        If handlersEnabled = True Then

            checkOut1Limit()


        End If
    End Sub


    ''' <summary>
    ''' Either bound of the pair re-checks both, because the rule compares start against end.
    ''' </summary>
    Private Sub numOut1fondoScala_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut1fondoScala.ValueChanged
        If handlersEnabled = True Then

            checkOut1Limit()


        End If
    End Sub


    ''' <summary>
    ''' changeOut2Tipo runs before setStato4, so the state is updated after the type change.
    ''' </summary>
    Private Sub cmbOut2tipo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOut2tipo.SelectedIndexChanged
        If handlersEnabled = True Then
            changeOut2Tipo()
            setStato4()


        End If
    End Sub

    ''' <summary>
    ''' A single handler serves both the start and end controls of output 2.
    ''' </summary>
    Private Sub numOut2inizioScala_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut2inizioScala.ValueChanged, numOut2fondoScala.ValueChanged
        If handlersEnabled Then

            checkOut2Limit()


        End If
    End Sub

    Private Sub cmbOut3tipo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbOut3tipo.SelectedIndexChanged
        If handlersEnabled = True Then
            changeOut3Tipo()
            setStato5()


        End If

    End Sub


    ''' <summary>
    ''' A single handler serves both bounds of output 3.
    ''' </summary>
    Private Sub numOut3inizioScala_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut3inizioScala.ValueChanged, numOut3fondoScala.ValueChanged

        If handlersEnabled Then

            checkOut3Limit()


        End If
    End Sub

    ''' <summary>
    ''' The fault value is copied as is; its only bounds are the control's Minimum and Maximum set
    ''' in setOutputRanges.
    ''' </summary>
    Private Sub numOut1fault_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut1fault.ValueChanged
        If handlersEnabled = True Then
            out1Vfault = CDbl(numOut1fault.Value)

        End If
    End Sub

    Private Sub numOut2fault_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut2fault.ValueChanged
        If handlersEnabled = True Then
            out2Vfault = CDbl(numOut2fault.Value)

        End If
    End Sub

    Private Sub numOut3fault_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numOut3fault.ValueChanged
        If handlersEnabled = True Then
            out3Vfault = CDbl(numOut3fault.Value)

        End If
    End Sub

    Private Sub numTestOut1norm_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    ''' <summary>
    ''' Maps each normalized test value onto its scale as min + (max - min) / 10000 * norm. Example:
    ''' min 4, max 20, norm 5000 gives 4 + 16 / 10000 * 5000 = 12. If parsing or a Value assignment
    ''' throws, the Catch ends the method and the remaining outputs are left unchanged.
    ''' </summary>
    Private Sub updateOut123V()
        Try
            ' The text is converted with CType, so the current culture's number format applies.
            Dim max As Double = CType(txtTestOut1fondoScala.Text, Double)
            Dim min As Double = CType(txtTestOut1inizioScala.Text, Double)
            numTestOut1.Value = CDec(min + (max - min) / 10000 * CDbl(numTestOut1norm.Value))

            max = CType(txtTestOut2fondoScala.Text, Double)
            min = CType(txtTestOut2inizioScala.Text, Double)
            numTestOut2.Value = CDec(min + (max - min) / 10000 * CDbl(numTestOut2norm.Value))

            max = CType(txtTestOut3fondoScala.Text, Double)
            min = CType(txtTestOut3inizioScala.Text, Double)

            numTestOut3.Value = CDec(min + (max - min) / 10000 * CDbl(numTestOut3norm.Value))
        Catch ex As Exception

        End Try


    End Sub
#End Region

#Region "Help"
    Private Sub HelpToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem1.Click
        showHelp()
    End Sub


#End Region
    ''' <summary>
    ''' Each of the first three entries selects the range for one output: 0 gives -10.5 to 10.5, and
    ''' any other value gives 0 to 21. If the array has fewer than three entries, no control is
    ''' changed.
    ''' </summary>
    Private Sub setOutputRanges(ByVal values As Integer())
        ' Setting Minimum or Maximum can clamp Value and raise ValueChanged, so the handlers are
        ' turned off first.
        handlersEnabled = False


        If values.Length > 2 Then
            If values(0) = 0 Then
                numOut1inizioScala.Minimum = -10.5D
                numOut1inizioScala.Maximum = 10.5D
                numOut1fondoScala.Minimum = -10.5D
                numOut1fondoScala.Maximum = 10.5D
                ' The bounds are set before the stored values are applied, so adattaValore clamps
                ' against the new range.
                adattaValore(numOut1inizioScala, out1VinizioScala)
                adattaValore(numOut1fondoScala, out1VfineScala)
                numOut1fault.Minimum = -10.5D
                numOut1fault.Maximum = 10.5D
                adattaValore(numOut1fault, out1Vfault)
            Else
                numOut1inizioScala.Minimum = 0
                numOut1inizioScala.Maximum = 21
                numOut1fondoScala.Minimum = 0
                numOut1fondoScala.Maximum = 21
                adattaValore(numOut1inizioScala, out1VinizioScala)
                adattaValore(numOut1fondoScala, out1VfineScala)
                numOut1fault.Minimum = 0
                numOut1fault.Maximum = 21
                adattaValore(numOut1fault, out1Vfault)
            End If

            If values(1) = 0 Then
                numOut2inizioScala.Minimum = -10.5D
                numOut2inizioScala.Maximum = 10.5D
                numOut2fondoScala.Minimum = -10.5D
                numOut2fondoScala.Maximum = 10.5D
                adattaValore(numOut2inizioScala, out2VinizioScala)
                adattaValore(numOut2fondoScala, out2VfineScala)
                numOut2fault.Minimum = -10.5D
                numOut2fault.Maximum = 10.5D
                adattaValore(numOut2fault, out2Vfault)
            Else
                numOut2inizioScala.Minimum = 0
                numOut2inizioScala.Maximum = 21
                numOut2fondoScala.Minimum = 0
                numOut2fondoScala.Maximum = 21
                adattaValore(numOut2inizioScala, out2VinizioScala)
                adattaValore(numOut2fondoScala, out2VfineScala)
                numOut2fault.Minimum = 0
                numOut2fault.Maximum = 21
                adattaValore(numOut2fault, out2Vfault)
            End If

            If values(2) = 0 Then
                numOut3inizioScala.Minimum = -10.5D
                numOut3inizioScala.Maximum = 10.5D
                numOut3fondoScala.Minimum = -10.5D
                numOut3fondoScala.Maximum = 10.5D
                adattaValore(numOut3inizioScala, out3VinizioScala)
                adattaValore(numOut3fondoScala, out3VfineScala)
                numOut3fault.Minimum = -10.5D
                numOut3fault.Maximum = 10.5D
                adattaValore(numOut3fault, out3Vfault)
            Else
                numOut3inizioScala.Minimum = 0
                numOut3inizioScala.Maximum = 21
                numOut3fondoScala.Minimum = 0
                numOut3fondoScala.Maximum = 21
                adattaValore(numOut3inizioScala, out3VinizioScala)
                adattaValore(numOut3fondoScala, out3VfineScala)
                numOut3fault.Minimum = 0
                numOut3fault.Maximum = 21
                adattaValore(numOut3fault, out3Vfault)
            End If

        End If

        ' Handlers are turned back on only after all three outputs are done.
        handlersEnabled = True

    End Sub

    ''' <summary>
    ''' Clamps val into the control's range before assigning it, because NumericUpDown.Value throws
    ''' ArgumentOutOfRangeException outside Minimum to Maximum. Example: -10 on a 0 to 21 control
    ''' becomes 0, and 25 becomes 21.
    ''' </summary>
    Private Sub adattaValore(ByRef numbox As System.Windows.Forms.NumericUpDown, ByVal val As Double)
        If val < CDbl(numbox.Minimum) Then
            numbox.Value = numbox.Minimum
            Return

        End If

        If val > CDbl(numbox.Maximum) Then
            numbox.Value = numbox.Maximum
            Return

        End If
        ' The value is in range at this point, so the decimal conversion is assigned directly.
        numbox.Value = CDec(val)

    End Sub

#End Region


End Class
