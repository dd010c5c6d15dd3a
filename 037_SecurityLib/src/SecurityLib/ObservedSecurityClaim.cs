/*
 * Copies a security claim and attaches an Enforced flag. The private constructor means callers
 * must use Ignored, which sets the flag false, or Observed, which sets it true.
 */
namespace SecurityLib
{
    public class ObservedSecurityClaim : SecurityClaim
    {
        public bool Enforced { get; set; }

        private ObservedSecurityClaim(SecurityClaim claim, bool enforced) : base(claim)
        {
            Enforced = enforced;
        }

        public static ObservedSecurityClaim Ignored(SecurityClaim claim)
        {
            return new ObservedSecurityClaim(claim, false);
        }

        public static ObservedSecurityClaim Observed(SecurityClaim claim)
        {
            return new ObservedSecurityClaim(claim, true);
        }
    }
}
