// Stand-in for the host program's shared enums and small types (Rallato.Common.*), with the members the plug-in API uses.
namespace Rallato.Common.Patient
{
    public enum ESex : byte { }
    public enum EPatientStatus : byte { }
}
namespace Rallato.Common.Misc
{
    public class MiscEnums { public enum EJournalContactType { } }
}
namespace Rallato.Common.Referral
{
    public enum EReferralType : byte { Patient = 0, Contact = 1 }
    public enum EApptRefferalType { None = 0 }
}
namespace Rallato.Common.Appointment
{
    [System.Flags] public enum EApptScheduleFlags { None = 0 }
    /// <summary>Appointment status ids; UseDefault and Any are query values, never a stored status.</summary>
    public enum EStatus : byte { UseDefault = 254, Any = 255 }
    public class ApptFollowupReason { }
    public class ApptProcedureInfo { }
    public class NewPatientInfo { }
}
namespace Rallato.Common.Claims { public enum EDeductibleType { } }
namespace Rallato.Common.Controls { public enum ESubscriptionEvent { } }
// Namespaces the plug-in API imports without using a type from them.
namespace Rallato.Common.APICore { class Ns { } }
namespace Rallato.Common.Insurance { class Ns { } }
namespace Rallato.Common.Insurance.Claims { class Ns { } }
namespace Rallato.Common.Person { class Ns { } }
namespace Rallato.Common.Procedures { class Ns { } }
namespace Rallato.PORep.Domain { class Ns { } }
namespace Rallato.PORep.Supporting.BatchESubmission { class Ns { } }
