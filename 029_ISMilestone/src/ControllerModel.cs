/*
 * Lists the controller models, numbered from zero, with Unsupported as the last value.
 */
namespace ISMilestone
{
    enum ControllerModel
    {
        Axis = 0,
        Azure,
        HID,
        Dorvevia,
        Unsupported
    };
}
