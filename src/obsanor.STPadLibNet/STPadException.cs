/*
 * Exception carrying an integer error code that callers read through ErrorCode; all constructors
 * are internal, so only this assembly can create it.
 */
namespace obsanor.STPadLibNet
{
	using System;

	public class STPadException : System.Exception
	{
		public int ErrorCode
		{
			get
			{
				return m_nError;
			}
		}

		internal STPadException(string message, int nError) : base(message)
		{
			m_nError = nError;
		}

		internal STPadException(int nError)
		{
			m_nError = nError;
		}

		internal STPadException(string message, Exception inner)
			: base(message, inner)
		{
		}

		internal STPadException(string message) : base(message)
		{
		}

		internal STPadException() {}

		/// <summary>
		/// Stays 0 when a constructor without an error code is used.
		/// </summary>
		protected int m_nError = 0;
	}
}
