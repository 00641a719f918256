/*
 * EncoderRedisInfo keeps an encoder's four states in an inner EncoderStateMessage and exposes them
 * as properties that read and write through it, next to a timestamp and the encoder's properties.
 * RedisAgentEncoderKeyBuilder builds the key strings used for that data, all shaped as "ENC.",
 * then the MAC address, then a suffix.
 */
using System;
using System.Linq;
using System.Text;

namespace Symelor.Lodging.Common.Encoding
{
  #region Encoder Redis key builder

  [Serializable]
  public class EncoderRedisInfo
  {
    /// <summary>
    /// Created in the constructor and never reassigned here; the setters check it for null but the
    /// getters do not.
    /// </summary>
    private EncoderStateMessage _EncoderStateObject;

    #region Constructor
    public EncoderRedisInfo()
    {
      _EncoderStateObject = new EncoderStateMessage();
    }
    #endregion

    public eEncoderConnectionState ConnectionState
    {
      get { return _EncoderStateObject.ConnectionState; }
      set { if (!object.Equals(_EncoderStateObject, null)) _EncoderStateObject.ConnectionState = value; }
    }

    public eEncoderProcessingState ProcessingState
    {
      get { return _EncoderStateObject.ProcessingState; }
      set { if (!object.Equals(_EncoderStateObject, null)) _EncoderStateObject.ProcessingState = value; }
    }

    public DateTime ProcessingStatDateTime { get; set; }

    public eEncoderRegistrationState RegistrationState
    {
      get { return _EncoderStateObject.RegistrationState; }
      set { if (!object.Equals(_EncoderStateObject, null)) _EncoderStateObject.RegistrationState = value; }
    }

    public eEncoderTransactionState TransactionState
    {
      get { return _EncoderStateObject.TransactionState; }
      set { if (!object.Equals(_EncoderStateObject, null)) _EncoderStateObject.TransactionState = value; }
    }

    public EncoderProperties EncoderObject { get; set; }
  }

  public static class RedisAgentEncoderKeyBuilder
  {
    public static string BuildEncoderStatusKeyToken(string macAddress)
    {
      // For macAddress "M" this gives "ENC.M.EncoderStatus"; a null address gives
      // "ENC..EncoderStatus", because string concatenation treats null as empty.
      return string.Concat("ENC." + macAddress, ".EncoderStatus");
    }

    public static string BuildAllEncoderStatusKeyToken()
    {
      // Gives "ENC.*.EncoderStatus", a glob pattern that matches the status key of every encoder.
      return RedisAgentEncoderKeyBuilder.BuildEncoderStatusKeyToken("*");
    }

    public static string BuildRegistrationStatusKeyToken(string macAddress)
    {
      return string.Concat("ENC." + macAddress, ".RegistrationStatus");
    }

    public static string BuildConnectionStatusChangedKeyToken(string macAddress)
    {
      return string.Concat("ENC." + macAddress, ".ConnectionStatus");
    }
  }
  #endregion
}
