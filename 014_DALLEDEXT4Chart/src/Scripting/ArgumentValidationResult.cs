namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// Represents the result of validating a method's arguments
	/// </summary>
	class ArgumentValidationResult
	{
		bool					mValid;
		ArgumentValidationError[]	mErrors;

		/// <summary>
		/// Convenience form that always gives an empty error array, so Errors is never null through
		/// this constructor.
		/// </summary>
		public ArgumentValidationResult (bool valid)
		{
			mValid = valid;
			mErrors = new ArgumentValidationError[0];
		}

		/// <summary>
		/// Keeps the caller's array itself, so later changes to that array show through Errors.
		/// </summary>
		public ArgumentValidationResult (bool valid, ArgumentValidationError[] errors)
		{
			mValid = valid;
			mErrors = errors;
		}

		/// <summary>
		/// Gets a value indicating whether the arguments are valid.
		/// </summary>
		public bool	ArgsValid
		{
			get { return mValid; }
		}

		/// <summary>
		/// Gets the validation errors.
		/// </summary>
		public ArgumentValidationError[]	Errors
		{
			get { return mErrors; }
		}
	}
}
