namespace DalleMex.Milestone
{
    /// <summary>
    /// Kind of access controller behind a driver address, looked up from the Drivers table.
    /// </summary>
    enum ControllerModel
    {
        Axis = 0,
        Azure,
        HID,
        Dorvevia,
        Assa,
        Unsupported
    };
}
