/*
 * Carries an encoder failure as an exception, with an EncoderFailureReason value that callers can
 * check instead of parsing the message.
 */
using System;

namespace Symelor.Lodging.Common.Encoding
{
  public class EncoderOperationException : Exception
  {
    public EncoderFailureReason EncoderFailureReason { get; protected set; }

    public EncoderOperationException(EncoderFailureReason encoderFailureReason, string message, Exception ex)
      : base(message, ex)
    {
      this.EncoderFailureReason = encoderFailureReason;
    }

    /// <summary>
    /// This constructor sets only the reason, so Message is the default text and InnerException is
    /// null.
    /// </summary>
    public EncoderOperationException(EncoderFailureReason encoderFailureReason)
    {
      this.EncoderFailureReason = encoderFailureReason;
    }
  }
}
