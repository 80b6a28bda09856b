using System;

namespace GalveVio.CommunicationCenter
{
    /// <summary>
    /// Remote shell abstraction that TargetsPool pools and groups by GetGroupKey.
    /// </summary>
    public interface IDorratecShell
    {
        /// <summary>
        /// Connect to remote system
        /// </summary>
        /// <returns>true if succesfull otherwise false</returns>
        bool Connect();
        /// <summary>
        /// Send command to remote shell
        /// </summary>
        bool Send(String command);

		/// <summary>
		/// Sends raw data, unlike Send, which sends a command.
		/// </summary>
		bool Write(string data);

        /// <summary>
        /// Receive from remote shell expecting prompt
        /// </summary>
        bool PromptReceive(out String command);

        /// <summary>
        /// Receive from remote shell without expecting prompt
        /// </summary>
        int NonPromptReceive(out String response);

        /// <summary>
        /// Clear current receive buffer
        /// </summary>
        void Clear();

        /// <summary>
        /// Return group identifier for targetpool usage
        /// </summary>
        string GetGroupKey();

        /// <summary>
        /// Discard and close shell
        /// </summary>
        void Discard();

        /// <summary>
        /// Sets the prompt text that PromptReceive waits for.
        /// </summary>
        void SetPrompt(string prompt);
        string GetPrompt();
        /// <summary>
        /// Closes the connection; Discard releases its resources.
        /// </summary>
        void Close();
        string GetPassword();
        string GetHost();
        string GetUser();
    }
}
