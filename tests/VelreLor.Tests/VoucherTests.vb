''' <summary>1040-ES vouchers, 1041-ES vouchers.</summary>
Public Class VoucherTests

    <Fact>
    Public Sub Load1040ESBlocksTheSpouseFieldsForStatusOne()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 1)
            Assert.False(host.Box("1040ESSpouseSSN_1").Visible)
            ' Filing status 1 hides the spouse boxes and makes the spouse fields read-only on
            ' every voucher. This is checked on voucher 1's box and voucher 4's field, while the
            ' client boxes stay visible.
            Assert.True(host.Viewer.Document.Form.Fields("1040ESSpouseFirstName_4").ReadOnly)
            Assert.True(host.Box("1040ESClientSSN_1").Visible)
            ' Status "2" lifts the block: the box is visible again and the field is editable.
            host.Control.Set1040ES_FilingStatus("2")
            Assert.True(host.Box("1040ESSpouseSSN_1").Visible)
            Assert.False(host.Viewer.Document.Form.Fields("1040ESSpouseFirstName_4").ReadOnly)
            host.Control.Set1040ES_FilingStatus("single")
            host.Control.Load1040ES(host.FilePath("none"), 2)
            ' A non-numeric status such as "single" and a load from a missing folder each add one
            ' message, two in all.
            Assert.Equal(2, host.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentVouchersOf1040ESAreFilledAndDuplicated()
        Using host As New Host()
            host.Control.Load1040ES(host.Folder, 2)
            host.Control.SetPaymentVoucherAmount(host.Folder, 2, "1250.5", "300", "", Nothing)
            ' "1250.5" splits into "$ 1250" and cents "5", taken as written rather than padded to
            ' "50". A whole "300" gets "00" cents. The empty and Nothing amounts leave vouchers 3
            ' and 4 blank.
            Assert.Equal({"$ 1250", "5", "$ 300", "00", "", ""}, {"1Dollars", "1Cents", "2Dollars", "2Cents", "3Dollars", "4Cents"}.Select(Function(f) host.Control.GetFieldValue("1040ESVoucher" & f)))

            host.Control.SetFieldText("1040ESClientLastName_4", "Lee")
            host.Control.SetFormFieldText("1040ESClientLastName_1", "Old")
            host.Control.DuplicateVoucherData(host.Folder, "1040-ES Payment Vouchers")
            ' Duplication copies from voucher 4 onto the earlier vouchers, overwriting "Old" with
            ' "Lee".
            Assert.Equal("Lee", host.Control.GetFieldValue("1040ESClientLastName_1"))
            ' The voucher amounts are left untouched by duplication.
            Assert.Equal("$ 1250", host.Control.GetFieldValue("1040ESVoucher1Dollars"))
            host.Control.DuplicateVoucherData(host.Folder, "Vouchers")
            ' An unrecognized voucher set name produces a single message.
            Assert.Single(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub PaymentVouchersOf1041ESAreFilledAndDuplicated()
        Using host As New Host()
            host.Control.Load1041ES(host.Folder)
            ' Load1041ES puts "12/15" into the year field of all four vouchers.
            Assert.All(Enumerable.Range(1, 4), Sub(n) Assert.Equal("12/15", host.Control.GetFieldValue("1041ESYear_" & n)))
            host.Control.SetPaymentVoucherAmount(host.Folder, 6, "", "", "99.25", "7")
            ' Status 6 with amounts for vouchers 3 and 4 only: "99.25" gives "$ 99" and "25", and
            ' "7" gives "$ 7" and "00".
            Assert.Equal({"$ 99", "25", "$ 7", "00"}, {"3Dollars", "3Cents", "4Dollars", "4Cents"}.Select(Function(f) host.Control.GetFieldValue("1041ESVoucher" & f)))
            host.Control.SetFieldText("1041ES_EID_4", "123456789")
            host.Control.SetFormFieldText("1041ES_EID_2", "")
            host.Control.DuplicateVoucherData(host.Folder, "1041-ES Payment Vouchers")
            ' Voucher 4's EID is copied into the cleared voucher 2 and reads back formatted with
            ' its dash.
            Assert.Equal("12-3456789", host.Control.GetFieldValue("1041ES_EID_2"))
            Assert.Empty(host.Messages)
        End Using
    End Sub

End Class
