/*
 * Plain serializable record of one encoder's identity, connection details, versions and presence
 * flags, all with public getters and setters.
 */
using System;

namespace Symelor.Lodging.Common.Encoding
{
  [Serializable]
  public class EncoderProperties
  {
    public string Name { get; set; }
    public eEncoderConnectionType ConnectionType { get; set; }
    /// <summary>
    /// Stored as a plain int rather than eEncoderType, so any number fits.
    /// </summary>
    public int EncoderType { get; set; }
    /// <summary>
    /// Virtual, so a subclass can override how the address is read or stored.
    /// </summary>
    public virtual string MacAddress { get; set; }
    public string ClientMachineName { get; set; }
    public int ClientMachinePort { get; set; }
    public string EncoderVersion { get; set; }
    public string ClientServiceVersion { get; set; }
    public bool IsKeyPresent { get; set; }
    public bool IsHandHeldPresent { get; set; }
  }
}
