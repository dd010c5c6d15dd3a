/*
 * Declares an internal class holding only an empty parameterless constructor.
 */
namespace DrateLixDriver{
    internal class SwitchTechController
    {
        public SwitchTechController ()
        {}
    }
}
