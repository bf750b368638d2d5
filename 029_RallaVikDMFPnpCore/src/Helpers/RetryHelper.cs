/*
 * Runs a delegate up to maxRetries plus one times, sleeping after each failure for a time that
 * grows with the attempt count. The first and last errors are kept so that a final
 * ProvisioningException can report both. An AssemblyLoadException ends the loop at once and is
 * rewrapped without any retry.
 */
using RallaVik.DMF.PnpCore.CrossAppDomains;
using System;
using System.Threading;

namespace RallaVik.DMF.PnpCore.Helpers
{
  public static class RetryHelper
  {
    /// <summary>
    /// Inclusive bounds for maxRetries, checked before the first attempt.
    /// </summary>
    private const int Min = 0;
    private const int Max = 10;

    /// <summary>
    /// With maxRetries 3 and an action that always fails, the action runs four times and sleeps 2 s
    /// after each failure, 8 s in all. If throwAfterRetries is set, it then throws reporting 4
    /// retries. With maxRetries 0 there is one attempt and no sleep.
    /// </summary>
    public static void Execute(Action action, int maxRetries, bool throwAfterRetries)
    {
      CheckMaxRetiesArgument(maxRetries);

      int retries = Min;
      Exception currentError = null;
      Exception initialError = null;

      while (retries <= maxRetries)
      {
        try
        {
          action.Invoke();
          break;
        }
        catch (AssemblyLoadException ex)
          {
            throw new ProvisioningException(ex.ErrorMessage, ex);
          }
        catch (Exception ex)
        {
          // Only the first failure is kept as initialError; currentError is overwritten on every
          // failure.
          if (retries == 0)
          {
            initialError = ex;
          }

          currentError = ex;

          // A sleep also follows the final failed attempt, before the loop ends.
          if (maxRetries > 0)
          {
            SleepCurrentThread(retries);
          }

          retries++;
        }
      }

      // A success after earlier failures leaves the loop by break with retries still at most
      // maxRetries, so this test stops recovered runs from throwing. With throwAfterRetries false,
      // the errors are dropped.
      if (throwAfterRetries && currentError != null && retries > maxRetries)
      {
        ThrowException(retries, currentError, initialError);
      }
    }

    public static T Execute<T>(Func<T> func, int maxRetries, bool throwAfterRetries)
    {
      CheckMaxRetiesArgument(maxRetries);

      int retries = Min;
      Exception currentError = null;
      Exception initialError = null;

      while (retries <= maxRetries)
      {
        try
        {
          return func.Invoke();
        }
        catch (AssemblyLoadException ex)
          {
            throw new ProvisioningException(ex.ErrorMessage, ex);
          }
        catch (Exception ex)
        {
          if (retries == 0)
          {
            initialError = ex;
          }

          currentError = ex;

          if (maxRetries > 0)
          {
            SleepCurrentThread(retries);
          }

          retries++;
        }
      }

      // Reaching this point means every attempt failed, because success returns from inside the
      // loop. Without throwAfterRetries the caller gets default(T), for example null or 0.
      if (throwAfterRetries)
      {
        ThrowException(retries, currentError, initialError);
      }

      return default(T);
    }

    /// <summary>
    /// Delay by attempt index: 0–3 wait 2 s, 4–5 wait 5 s, 6–7 wait 10 s, and 8–10 wait 30 s.
    /// </summary>
    private static void SleepCurrentThread(int retries)
    {
      if (retries > 7)
      {
        Thread.Sleep(30 * 1000);
      }
      else if (retries > 5)
      {
        Thread.Sleep(10 * 1000);
      }
      else if (retries > 3)
      {
        Thread.Sleep(5 * 1000);
      }
      else
      {
        Thread.Sleep(2 * 1000);
      }
    }

    private static void CheckMaxRetiesArgument(int maxRetries)
    {
      if (maxRetries < Min || maxRetries > Max)
      {
        throw new ArgumentOutOfRangeException("maxRetries", string.Format("Max retries of {0} is invalid. It needs to be a number between {1} and {2} inclusive", maxRetries, Min, Max));
      }
    }

    /// <summary>
    /// The count shown is the loop counter, which after a full run equals the number of attempts.
    /// The initial error's full text and stack trace go into the message, while the final error
    /// becomes the inner exception.
    /// </summary>
    private static void ThrowException(int retries, Exception currentError, Exception initialError)
    {
      throw new ProvisioningException(string.Format("An error has occurred.\nAttempted {0} retries.\nFinal error: {1}\nInitial error: {2}\nInitial error stack trace: {3}",
          retries,
          currentError.Message,
          initialError.Message,
          initialError), currentError);
    }
  }
}
