using System;
using System.Collections.Generic;
namespace EVTARIX.ProFramework.DeviceCommunication.Common
{
    /// <summary>
    /// The Command class.
    /// Command is passed to the manager to be delivered to the device.
    /// </summary>
	public class Command{

		/// <summary>
		/// Gets or sets the name.
		/// </summary>
		/// <value>Name of Command.</value>
		public String Name {get; set;}
		
		/// <summary>
		/// Collection of Parameters.
		/// </summary>
		public Dictionary<string,ParameterValue> ParameterDictionary { get; set; }

		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		public Command() {
		}
		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		/// <param name="name">Name of Command.</param>
		/// <param name="parameters">Collection of Parameters.</param>
		public Command(String name, Dictionary<String, ParameterValue> parameters) {
			this.Name = name;
			// The caller's dictionary is kept by reference, so later changes by the caller show up
			// in this command.
			this.ParameterDictionary = parameters;
		}

		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		/// <param name="name">Name of Command.</param>
		/// <param name="parameterName">Name of Parameter.</param>
		/// <param name="parameterValue">Value of Parameter.</param>
		public Command(String name, String parameterName, ParameterValue parameterValue) {
			this.Name = name;
			// Capacity of one because these constructors hold a single parameter.
			this.ParameterDictionary = new Dictionary<string, ParameterValue>(1);
			this.ParameterDictionary.Add(parameterName, parameterValue);
        }
		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		/// <param name="name">Name of Command.</param>
		/// <param name="parameterName">Name of Parameter.</param>
		/// <param name="parameterValue">Value of Parameter.</param>
		public Command(String name, String parameterName, Byte parameterValue) {
			this.Name = name;
            this.ParameterDictionary = new Dictionary<string, ParameterValue>(1);
            this.ParameterDictionary.Add(parameterName, new ParameterValue(parameterValue));
        }
		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		/// <param name="name">Name of Command.</param>
		/// <param name="parameterName">Name of Parameter.</param>
		/// <param name="parameterValue">Value of Parameter.</param>
		public Command(String name, String parameterName, UInt16 parameterValue) {
			this.Name = name;
			this.ParameterDictionary = new Dictionary<string, ParameterValue>(1);
			this.ParameterDictionary.Add(parameterName, new ParameterValue(parameterValue));
        }
		/// <summary>
		/// Initializes a new instance of the Command class.
		/// </summary>
		/// <param name="name">Name of Command.</param>
		/// <param name="parameterName">Name of Parameter.</param>
		/// <param name="parameterValue">Value of Parameter.</param>
		public Command(String name, String parameterName, Boolean parameterValue) {
			this.Name = name;
			this.ParameterDictionary = new Dictionary<string, ParameterValue>(1);
			this.ParameterDictionary.Add(parameterName, new ParameterValue(parameterValue));
        }

		/// <summary>
		/// Outputs a string representation of the Command.
		/// </summary>
		/// <returns>Returns String representing object.</returns>
		public override string ToString() {
			string paramStrings="";
			if (this.ParameterDictionary != null) {
				foreach (string Key in ParameterDictionary.Keys){
					// A null ParameterValue in the dictionary throws NullReferenceException here.
					paramStrings += ". " + Key + "=" + ParameterDictionary[Key].ToString();
				}
			}
			// Example: "Set. speed=[Dec: 5 Hex:05 Bin:00000101]".
			return (this.Name + paramStrings);
		}

    }
}
