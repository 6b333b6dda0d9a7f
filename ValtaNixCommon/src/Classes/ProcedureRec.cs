/*
 * Exposes one v_ProcedureRec row through IRallatoProcedureRec as read-only properties. The
 * constructor keeps the row, and every property reads the matching field of that row on each
 * access, with no conversion, caching or setter. Values therefore follow whatever the row holds at
 * the time they are read.
 */
using System;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;
using ValtaNix.Common.Interfaces;
using Rallato.Common.APICore;

namespace ValtaNix.Common.Classes
{
    class ProcedureRec : IRallatoProcedureRec
    {
        /// <summary>
        /// The single backing row for all properties; it is assigned only in the constructor.
        /// </summary>
        private v_ProcedureRec _procedurerec; 

        /// <summary>
        /// Takes rec without a null check, so a null rec surfaces as a NullReferenceException from
        /// the first property read, not here.
        /// </summary>
        public ProcedureRec(v_ProcedureRec rec)
        {
            _procedurerec = rec;
        }

        /// <summary>
        /// Integer fields of the row are returned unchanged; this class does not check that they
        /// refer to existing records.
        /// </summary>
        public int _patid { get { return _procedurerec.Patid; } }
        public int _procid { get { return _procedurerec.Procid; } }
        public int _guarid { get { return _procedurerec.Guarid; } }
        public byte _chartstatus { get { return _procedurerec.Chartstatus; } }
        public byte _authstatus { get { return _procedurerec.Authstatus; } }
        public DateTime _procdate { get { return _procedurerec.Procdate; } }
        public int _proccodeid { get { return _procedurerec.Proccodeid; } }
        public int _preauthid { get { return _procedurerec.Preauthid; } }
        public int _claimid { get { return _procedurerec.Claimid; } }
        public byte _proclogclass { get { return _procedurerec.Proclogclass; } }
        public byte _proclogorder { get { return _procedurerec.Proclogorder; } }
        public string _provid { get { return _procedurerec.Provid; } }
        public bool _history { get { return _procedurerec.History; } }
        public byte _authstatus2 { get { return _procedurerec.Authstatus2; } }
        /// <summary>
        /// Money amounts come back as the row's decimal values, with no rounding or summing here.
        /// </summary>
        public decimal _amt { get { return _procedurerec.Amt; } }
        public decimal _amtpriminspaid { get { return _procedurerec.Amtpriminspaid; } }
        public decimal _amtsecinspaid { get { return _procedurerec.Amtsecinspaid; } }
        public decimal _amtpreauth { get { return _procedurerec.Amtpreauth; } }
        public DateTime _createdate { get { return _procedurerec.Createdate; } }
        /// <summary>
        /// _amtsecpreauthdollar, _amtsecpreauthcents and _amtsecpreauth are each read from their
        /// own field; this code does not derive one from the others.
        /// </summary>
        public short _amtsecpreauthdollar { get { return _procedurerec.Amtsecpreauthdollar; } }
        public bool _paintflag { get { return _procedurerec.Paintflag; } }
        public byte _amtsecpreauthcents { get { return _procedurerec.Amtsecpreauthcents; } }
        public decimal _materialcost { get { return _procedurerec.Materialcost; } }
        public decimal _labexpense { get { return _procedurerec.Labexpense; } }
        public byte _cdareason { get { return _procedurerec.Cdareason; } }
        public byte _cdalabcode { get { return _procedurerec.Cdalabcode; } }
        public byte _toothrangestart { get { return _procedurerec.Toothrangestart; } }
        public byte _toothrangeend { get { return _procedurerec.Toothrangeend; } }
        /// <summary>
        /// Hands out the byte array the row returns; this getter makes no copy of its own.
        /// </summary>
        public byte[] _surfacestring { get { return _procedurerec.Surfacestring; } }
        /// <summary>
        /// _surfm is a byte while _surfo through _surf5 are bool, each matching the type of its
        /// field in the row.
        /// </summary>
        public byte _surfm { get { return _procedurerec.Surfm; } }
        public bool _surfo { get { return _procedurerec.Surfo; } }
        public bool _surfd { get { return _procedurerec.Surfd; } }
        public bool _surfl { get { return _procedurerec.Surfl; } }
        public bool _surff { get { return _procedurerec.Surff; } }
        public bool _surf5 { get { return _procedurerec.Surf5; } }
        public decimal _amtsecpreauth { get { return _procedurerec.Amtsecpreauth; } }
        /// <summary>
        /// DateTime fields such as this one are returned as stored, with no check for default or
        /// minimum values.
        /// </summary>
        public DateTime _invalidasofflagstpdate { get { return _procedurerec.Invalidasofflagstpdate; } }
        public bool _medproctype { get { return _procedurerec.Medproctype; } }
        public byte _srflag { get { return _procedurerec.Srflag; } }
        public bool _donotbillinsflag { get { return _procedurerec.Donotbillinsflag; } }
        public bool _diag { get { return _procedurerec.Diag; } }
        public int _refid { get { return _procedurerec.Refid; } }
        public byte _reftype { get { return _procedurerec.Reftype; } }
        public decimal _labfee2 { get { return _procedurerec.Labfee2; } }
        public string _cdalabcode2 { get { return _procedurerec.Cdalabcode2; } }
        public int _srflagex { get { return _procedurerec.Srflagex; } }
        /// <summary>
        /// _txcaseid and _txcaseindex are read separately, and no lookup of the related record
        /// happens here.
        /// </summary>
        public int _txcaseid { get { return _procedurerec.Txcaseid; } }
        public short _txcaseindex { get { return _procedurerec.Txcaseindex; } }
        public string _checknum { get { return _procedurerec.Checknum; } }
        public bool _appliedtopa { get { return _procedurerec.Appliedtopa; } }
        public byte _startcompdatereq { get { return _procedurerec.Startcompdatereq; } }
        public DateTime _completiondate { get { return _procedurerec.Completiondate; } }
        public DateTime _startdate { get { return _procedurerec.Startdate; } }
        public decimal _primestoverride4orphaned { get { return _procedurerec.Primestoverride4orphaned; } }
        public decimal _secestoverride4orphaned { get { return _procedurerec.Secestoverride4orphaned; } }
    }
}
