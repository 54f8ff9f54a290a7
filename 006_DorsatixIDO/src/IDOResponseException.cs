/*
 * Exception that carries an IDOResponseErrorInfo and uses its Message as the exception message;
 * the parameterless constructor leaves ErrorInfo null.
 */
using Dorsatix.Core.Common;
using Dorsatix.IDO.Protocol;

namespace Dorsatix.IDO
{
  public class IDOResponseException : MGException
  {
    public IDOResponseErrorInfo ErrorInfo;
    public IDOResponseException() : base()
    {
    }

    public IDOResponseException(IDOResponseErrorInfo errorInfo) : base(errorInfo.Message)
    {
      ErrorInfo = errorInfo;
    }
  }
}
