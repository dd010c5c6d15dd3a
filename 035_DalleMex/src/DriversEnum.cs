/*
 * Numeric driver ids, and a flags set that records which driver services are enabled.
 */
using System;

public enum DriverNumberEnum
{
    Assa = 28000,
    Axis = 29000,
    Azure = 22000,
    ZKBioSecurity = 20000,
    Zenitel = 1234,
    Torus = 5678,
    ILoq = 88888,
    /// <summary>
    /// Must match the id that AlocityDriver passes to its base constructor.
    /// </summary>
    Alocity = 3463453
}
[Flags]
public enum EnabledService
{
    None = 0,
    /// <summary>
    /// Each member is a single bit, so services combine. For example, AssaDSR | Alocity is 1 + 512
    /// = 513.
    /// </summary>
    AssaDSR = 1 << 0,
    Torus = 1 << 1,
    Z9OpenSDK = 1 << 2,
    Milestone = 1 << 3,
    WebVideo = 1 << 4,
    Axis = 1 << 5,
    ZKBioSecurity = 1 << 6,
    Zenitel = 1 << 7,
    ILoq = 1 << 8,
    Alocity = 1 << 9,
    // Names the driver programs pass (002, 003, 005, 012) for the flags above.
    ADR = Z9OpenSDK,
    AssaDsr = AssaDSR,
    MilestoneDriver = Milestone,
    WebVideoDriver = WebVideo
}
