using System;
using System.ComponentModel;
using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Indicates attributes that implement documentation for the property.
	/// </summary>
	[AttributeUsage( AttributeTargets.Property, Inherited = true, AllowMultiple = false )]
	[Obfuscation( Feature = "renaming", Exclude = true )]
	public class DocumentAttribute : Attribute
	{
		private string mHeader;
		private string mDefinition;
		private string mDefinitionList;
		private string mConfigure;
		private string mExample;
		private string mDetails;
		private string mDetailsList;
		private string mAlias;
		private string mLinkDisplay;
		private string mLinkURL;

		public DocumentAttribute( string name, string header, string definition )
		{
			mDefinition = name;
			mHeader = header;
			mDefinition = BuildList( definition );
		}

		/// <summary>
		/// Gets or sets the configure.
		/// </summary>
		/// <value>The configure.</value>
		public string Configure
		{
			get
			{
				return mConfigure;
			}
			set
			{
				mConfigure = BuildList( value );
			}
		}

		/// <summary>
		/// Gets or sets the example.
		/// </summary>
		/// <value>The example.</value>
		public string Example
		{
			get
			{
				return mExample;
			}
			set
			{
				mExample = BuildList( value );
			}
		}

		/// <summary>
		/// Gets or sets the details.
		/// </summary>
		/// <value>The details.</value>
		public string Details
		{
			get
			{
				return mDetails;
			}
			set
			{
				mDetails = BuildList( value );
			}
		}

		/// <summary>
		/// Meta info for Alias property
		/// </summary>
		/// <value>The alias.</value>
		public string Alias
		{
			get
			{
				return mAlias;
			}
			set
			{
				mAlias = value;
			}
		}

		/// <summary>
		/// Gets or sets the display link.
		/// </summary>
		/// <value>The display link.</value>
		public string LinkDisplay
		{
			get
			{
				return mLinkDisplay;
			}
			set
			{
				mLinkDisplay = value;
			}
		}

		/// <summary>
		/// Gets or sets the link URL.
		/// </summary>
		/// <value>The link URL.</value>
		public string LinkURL
		{
			get
			{
				return mLinkURL;
			}
			set
			{
				mLinkURL = value;
			}
		}

		/// <summary>
		/// Gets the description.
		/// </summary>
		/// <value>The description.</value>
		public string Description
		{
			get
			{
				// The header and rule are always emitted. Each later section appears only when its
				// text is not blank, always in the order definition, configure, example, details,
				// alias, link.
				string s = "<h4>" + mHeader + "</h4><hr>";

				if ( !string.IsNullOrWhiteSpace( mDefinition ) )
					s = s + mDefinition;

				// Configure, Example and Details have already been through BuildList, so they may
				// hold list markup rather than plain text.
				if ( !string.IsNullOrWhiteSpace( Configure ) )
				{
					s = s + "<h5><u>Configure:</u></h5>";
					s = s + Configure;
				}
				if ( !string.IsNullOrWhiteSpace( Example ) )
				{
					s = s + "<h5><u>Example:</u></h5>";
					s = s + Example;
				}
				if ( !string.IsNullOrWhiteSpace( Details ) )
				{
					s = s + "<h5><u>Details:</u></h5>";
					s = s + Details;
				}
				if ( !string.IsNullOrWhiteSpace( Alias ) )
				{
					s = s + "<h5><u>Alias:</u></h5>";
					s = s + Alias;
				}

				// LinkDisplay is used only when LinkURL is present. Without it, stock link text is
				// shown.
				if ( !string.IsNullOrWhiteSpace( LinkURL ) )
				{
					if ( !string.IsNullOrWhiteSpace( LinkDisplay ) )
						s = s + "<hr><a href='" + LinkURL + "'>" + LinkDisplay + "</a>";
					else
						s = s + "<hr><a href='" + LinkURL + "'>Click here to for more information.</a>";
				}

				return s;
			}
		}


		/// <summary>
		/// Turns '*'-separated text into a bullet list and '#'-separated text into a numbered list.
		/// For example, "Intro*A*B" gives
		/// &lt;p&gt;Intro&lt;/p&gt;&lt;ul&gt;&lt;li&gt;A&lt;/li&gt;&lt;li&gt;B&lt;/li&gt;&lt;/ul&gt;.
		/// Text with neither marker is returned unchanged.
		/// </summary>
		private string BuildList( string value )
		{
			string[] bulletList = value.Split( '*' );
			string[] digitList = value.Split( '#' );

			if ( bulletList.Length == 1 && digitList.Length == 1 )
				return value;

			string listType = "ul";
			string[] list = bulletList;

			// When both markers appear, the one that splits into more pieces picks the list type,
			// and ties go to bullets. The other marker stays in the items as literal text.
			if ( bulletList.Length < digitList.Length )
			{
				listType = "ol";
				list = digitList;
			}

			string s = "";
			string v = list[0];
			// Blank leading text adds no paragraph, so "*A" starts with the list. Adjacent
			// markers, as in "A**B", give an empty item.
			if ( !string.IsNullOrWhiteSpace( v ) )
				s = string.Format( "<p>{0}</p>", v );

			s = s + string.Format( "<{0}>", listType );
			for ( int i = 1; i < list.Length; i++ )
				s = s + string.Format( "<li>{0}</li>", list[i] );

			s = s + string.Format( "</{0}>", listType );

			return s;
		}
	}
}
