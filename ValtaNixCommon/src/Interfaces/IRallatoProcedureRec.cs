/*
 * Read-only procedure log record, returned by IRallatoDataProvider.GetProcedureByProcid. It
 * carries the procedure's dates, provider, billing and pre-authorization amounts, tooth range and
 * surface members, and treatment-case links.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoProcedureRec
    {
        int _patid { get; }

        int _procid { get; }

        int _guarid { get; }

        byte _chartstatus { get; }

        byte _authstatus { get; }

        DateTime _procdate { get; }

        int _proccodeid { get; }

        int _preauthid { get; }

        int _claimid { get; }

        byte _proclogclass { get; }

        byte _proclogorder { get; }

        string _provid { get; }

        bool _history { get; }

        byte _authstatus2 { get; }

        decimal _amt { get; }

        /// <summary>
        /// The paid and pre-authorized amounts are decimal. The secondary pre-authorization also
        /// appears as _amtsecpreauthdollar (Int16) and _amtsecpreauthcents (byte), beside the
        /// decimal _amtsecpreauth.
        /// </summary>
        decimal _amtpriminspaid { get; }

        decimal _amtsecinspaid { get; }

        decimal _amtpreauth { get; }

        DateTime _createdate { get; }

        Int16 _amtsecpreauthdollar { get; }

        Boolean _paintflag { get; }

        byte _amtsecpreauthcents { get; }

        decimal _materialcost { get; }

        decimal _labexpense { get; }

        byte _cdareason { get; }

        byte _cdalabcode { get; }

        byte _toothrangestart { get; }

        byte _toothrangeend { get; }

        /// <summary>
        /// Surface data appears both as the _surfacestring byte array and as single members, with
        /// _surfm a byte and the rest Boolean.
        /// </summary>
        Byte[] _surfacestring { get; }

        byte _surfm { get; }

        Boolean _surfo { get; }

        Boolean _surfd { get; }

        Boolean _surfl { get; }

        Boolean _surff { get; }

        Boolean _surf5 { get; }

        decimal _amtsecpreauth { get; }

        DateTime _invalidasofflagstpdate { get; }

        Boolean _medproctype { get; }

        byte _srflag { get; }

        Boolean _donotbillinsflag { get; }

        bool _diag { get; }

        int _refid { get; }

        byte _reftype { get; }

        decimal _labfee2 { get; }

        string _cdalabcode2 { get; }

        /// <summary>
        /// _srflag is a byte and _srflagex an int, while _cdalabcode is a byte and _cdalabcode2 a
        /// string.
        /// </summary>
        int _srflagex { get; }

        int _txcaseid { get; }

        Int16 _txcaseindex { get; }

        string _checknum { get; }

        Boolean _appliedtopa { get; }

        byte _startcompdatereq { get; }

        DateTime _completiondate { get; }

        DateTime _startdate { get; }

        decimal _primestoverride4orphaned { get; }

        decimal _secestoverride4orphaned { get; }
    }
}
