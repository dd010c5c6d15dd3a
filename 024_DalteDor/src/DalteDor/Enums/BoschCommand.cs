namespace DalteDor.Enums
{
    /// <summary>
    /// Command codes sent to the panel.
    /// </summary>
    internal enum BoschCommand : byte
    {
        /// <summary>
        /// Request panel information.
        /// </summary>
        PanelInfo = 0x01,
        /// <summary>
        /// Send a passcode to the panel.
        /// </summary>
        Passcode = 0x06,
        /// <summary>
        /// Set the clock on the panel (panel local time).
        /// </summary>
        SetPanelLocalTime = 0x11,
        /// <summary>
        /// Get the current date and time (panel local time).
        /// </summary>
        GetDateTime = 0x12,
        /// <summary>
        /// Request last found event as raw code.
        /// </summary>
        GetEventAsRaw = 0x15,
        /// <summary>
        /// Request last found event as text code.  
        /// </summary>
        GetEventAsText = 0x16,
        /// <summary>
        /// Get panel capacity/capability indicators.
        /// </summary>
        GetPanelCapacities = 0x1F,
        /// <summary>
        /// Silence the alarm bell.
        /// </summary>
        SilenceBell = 0x19,
        /// <summary>
        /// Get the arm/disarm status of areas.
        /// </summary>
        GetAreaStatus = 0x26,
        /// <summary>
        /// Arm or disarm areas.
        /// </summary>
        ArmArea = 0x27,
        /// <summary>
        /// Get the text name of an area (panel local area number)
        /// </summary>
        GetAreaText = 0x29,
        /// <summary>
        /// Set the text name of an area (panel local area number)
        /// </summary>
        SetAreaText = 0x2A,
        /// <summary>
        /// Request list of configured doors
        /// </summary>
        GetConfiguredDoors = 0x2B,
        /// <summary>
        /// Request the door state of a specific door.
        /// </summary>
        GetDoorStatus = 0x2C,
        /// <summary>
        /// Change the state of a specific door.
        /// </summary>
        SetDoorState = 0x2D,
        /// <summary>
        /// Request a text name of a door.
        /// </summary>
        GetDoorText = 0x2E,
        /// <summary>
        /// Request the output state of a specific output.
        /// </summary>
        GetOutputStatus = 0x31,
        /// <summary>
        /// Change the state of a specific output.
        /// </summary>
        SetOutputState = 0x32,
        /// <summary>
        /// Reads the text name of an output.
        /// </summary>
        GetOutputText = 0x33,
        /// <summary>
        /// Change the text name of an output.
        /// </summary>
        SetOutputText = 0x34,
        /// <summary>
        /// Get the current point state.
        /// </summary>
        GetPointStatus = 0x38,
        /// <summary>
        /// Request the bypassed points.
        /// </summary>
        RequestBypassedPoint = 0x39,
        /// <summary>
        /// Bypass a specific point
        /// </summary>
        BypassPoint = 0x3A,
        /// <summary>
        /// Unbypass a specific point
        /// </summary>
        UnbypassPoint = 0x3B,
        /// <summary>
        /// Get a point name.
        /// </summary>
        GetPointText = 0x3C,
        /// <summary>
        /// Set the point name.
        /// </summary>
        SetPointText = 0x3D,
        /// <summary>
        /// Request user data.
        /// </summary>
        RequestUser = 0x40,
        /// <summary>
        /// Set the passcode and user name for a specific user.
        /// </summary>
        SetUser = 0x41,
        /// <summary>
        /// Delete a user.
        /// </summary>
        DeleteUser = 0x42,
        /// <summary>
        /// Request the authority level of a user.
        /// </summary>
        RequestAuthorityLevel = 0x44,
        /// <summary>
        /// Set the panel date and time (UTC).
        /// </summary>
        SetPanelUTCDateTime = 0x58,
        /// <summary>
        /// Request extended user data from the panel.
        /// </summary>
        RequestUserInfo = 0x5A,
        /// <summary>
        /// Update extended user data.
        /// </summary>
        SetUserInfo = 0x5B,
        /// <summary>
        /// Request information about a schedule
        /// </summary>
        RequestSkedInfo = 0x5C,
        /// <summary>
        /// Set information a schedule
        /// </summary>
        SetSkedInfo = 0x5D,
        /// <summary>
        /// Get extended point status info.
        /// </summary>
        GetExtendedPointStatus = 0x59
    }
}
