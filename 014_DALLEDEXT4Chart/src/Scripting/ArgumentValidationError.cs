using System;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// Used as used to describe a validation error in method arguments.
	/// </summary>
	class ArgumentValidationError
	{
		int			mArgIndex;
		Type        mExpectedType;
		Type        mProvidedType;

		/// <summary>
		/// Stores the three values as given, with no null checks; any of them may be null if a
		/// caller passes null.
		/// </summary>
		public ArgumentValidationError (int argIdx, Type expectedType, Type providedType)
		{
			// Nothing in this class fixes whether the index counts from zero or one.
			mArgIndex = argIdx;
			mExpectedType = expectedType;
			mProvidedType = providedType;
		}

		/// <summary>
		/// Gets the index of the invalid argument.
		/// </summary>
		public int		ArgumentIndex
		{
			get { return mArgIndex; }
		}

		/// <summary>
		/// Gets the expected type of the argument.
		/// </summary>
		public Type		ExpectedType
		{
			get { return mExpectedType; }
		}

		/// <summary>
		/// Gets the actual provided type of the argument.
		/// </summary>
		public Type		ProvidedType
		{
			get { return mProvidedType; }
		}
	}
}
