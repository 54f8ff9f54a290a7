/*
 * Round-trips protocol objects through their XML forms without any service: request and response
 * envelopes, load, update and invoke payloads, error headers, the normalized text of values,
 * validator and inline-list parsing, the payload factory, license info and script messages.
 * RoundTripRequest and RoundTripResponse wrap a payload in an envelope for session S1, write it
 * with ToXml, parse it with FromXml and cast the payload back. A wrong payload type therefore
 * fails at the cast. Each test builds its own objects, so the tests share no state.
 */
using System;
using System.Data;
using System.Linq;
using Dorsatix.Core;
using Dorsatix.Core.Common;
using Dorsatix.IDO.Protocol;
using Xunit;

namespace CSharpTests
{
	public class ProtocolTests
	{
		/// <summary>
		/// Besides returning the payload, this checks that the session id and the request type
		/// survive the XML.
		/// </summary>
		static T RoundTripRequest<T>(RequestType type, PayloadBase payload) where T : PayloadBase
		{
			IDORequestEnvelope envelope = new IDORequestEnvelope("S1");
			envelope.Requests.Add(type, payload);
			IDORequestEnvelope read = IDORequestEnvelope.FromXml(envelope.ToXml());
			Assert.Equal("S1", read.SessionID);
			Assert.Equal(type, read.Requests[0].RequestType);
			return (T)read.Requests[0].GetRequestPayload();
		}

		static T RoundTripResponse<T>(RequestType type, PayloadBase payload) where T : PayloadBase
		{
			IDOResponseEnvelope envelope = new IDOResponseEnvelope("S1");
			envelope.Responses.Add(new IDOResponse(type, payload));
			IDOResponseEnvelope read = IDOResponseEnvelope.FromXml(envelope.ToXml());
			return (T)read.Responses[0].GetResponsePayload();
		}

		[Fact]
		public void LoadRequestKeepsFilterOrderAndCap()
		{
			LoadCollectionRequestData load = new LoadCollectionRequestData();
			load.IDOName = "SLItems";
			load.PropertyList = new PropertyList("Item,Description");
			// A filter holding quotes, LIKE and a comparison must come back character for
			// character.
			load.Filter = "Item LIKE 'A%' AND Qty > 1";
			load.OrderBy = "Item DESC";
			load.RecordCap = 5;

			LoadCollectionRequestData read = RoundTripRequest<LoadCollectionRequestData>(RequestType.LoadCollection, load);

			Assert.Equal("SLItems", read.IDOName);
			// PropertyList splits the comma-separated text into its names.
			Assert.Equal(new[] { "Item", "Description" }, read.PropertyList.GetArray());
			Assert.Equal(load.Filter, read.Filter);
			Assert.Equal("Item DESC", read.OrderBy);
			Assert.Equal(5, read.RecordCap);
		}
		[Fact]
		public void LoadResponseFillsTypedTable()
		{
			LoadCollectionResponseData response = new LoadCollectionResponseData();
			response.IDOName = "SLItems";
			response.PropertyList = new PropertyList("Item,Qty,Due");
			response.AddNewItem(new object[] { "A-1", 2.5m, new DateTime(2026, 1, 2, 3, 4, 5, 6) });
			// Both IDONull.Value and DBNull.Value are accepted as null values.
			response.AddNewItem(new object[] { "B-2", IDONull.Value, DBNull.Value });
			response.Items[0].PropertyValues[1].Modified = true;

			LoadCollectionResponseData read = RoundTripResponse<LoadCollectionResponseData>(RequestType.LoadCollection, response);
			// Only the property value marked Modified reads back as modified; the flags travel per
			// value.
			Assert.Equal(new[] { false, true, false }, read.Items[0].PropertyValues.Select(v => v.Modified).ToArray());
			DataTable table = new DataTable();
			table.Columns.Add("Item", typeof(string));
			table.Columns.Add("Qty", typeof(decimal));
			table.Columns.Add("Due", typeof(DateTime));
			// Fill converts the text values to the column types, names the table after the IDO,
			// turns nulls into DBNull and leaves the rows Unchanged. The DateTime keeps its 6
			// milliseconds.
			read.Fill(table);

			Assert.Equal("SLItems", table.TableName);
			Assert.Equal(2.5m, table.Rows[0]["Qty"]);
			Assert.Equal(new DateTime(2026, 1, 2, 3, 4, 5, 6), table.Rows[0]["Due"]);
			Assert.Equal(DBNull.Value, table.Rows[1]["Qty"]);
			Assert.Equal(DataRowState.Unchanged, table.Rows[1].RowState);
		}

		[Fact]
		public void UpdateRequestCarriesEachActionAndNestedUpdates()
		{
			UpdateCollectionRequestData update = new UpdateCollectionRequestData("SLItems");
			update.RefreshAfterUpdate = true;
			foreach (UpdateAction action in new[] { UpdateAction.Insert, UpdateAction.Update, UpdateAction.Delete })
			{
				// Inserts carry an empty ItemID, while the others get "ID" plus the action name,
				// for example "IDUpdate". ItemNumber is the action's integer value, which the
				// assertions show is 4 for Delete.
				IDOUpdateItem item = new IDOUpdateItem { Action = action, ItemID = action == UpdateAction.Insert ? "" : "ID" + action, ItemNumber = (int)action };
				// The third argument is the modified flag, false only for the Delete item.
				item.Properties.Add("Item", "I" + action, action != UpdateAction.Delete);
				update.Items.Add(item);
			}
			UpdateCollectionRequestData child = new UpdateCollectionRequestData("SLItemwhses");
			child.Items.Add(new IDOUpdateItem { Action = UpdateAction.Insert });
			update.Items[0].AddNestedUpdate(child);
			// Adding a null nested update adds nothing, so Single finds just the SLItemwhses
			// child.
			update.Items[0].AddNestedUpdate(null);

			UpdateCollectionRequestData read = RoundTripRequest<UpdateCollectionRequestData>(RequestType.UpdateCollection, update);

			Assert.Equal(new[] { UpdateAction.Insert, UpdateAction.Update, UpdateAction.Delete }, read.Items.Select(i => i.Action).ToArray());
			Assert.Equal("IDUpdate", read.Items[1].ItemID);
			Assert.Equal(4, read.Items[2].ItemNumber);
			Assert.True(read.Items[1].Properties["Item"].Modified);
			// The lower-case "item" still finds the Item property, so the Properties lookup
			// ignores case.
			Assert.False(read.Items[2].Properties["item"].Modified);
			Assert.Equal("SLItemwhses", Assert.IsType<UpdateCollectionRequestData>(Assert.Single(read.Items[0].NestedUpdates)).IDOName);

			// A response built from the request holds a cloned item. Its nested update reads back
			// as the response type, not the request type.
			UpdateCollectionResponseData answer = new UpdateCollectionResponseData(read);
			answer.Items.Add(read.Items[0].Clone());
			UpdateCollectionResponseData readAnswer = RoundTripResponse<UpdateCollectionResponseData>(RequestType.UpdateCollection, answer);
			Assert.IsType<UpdateCollectionResponseData>(Assert.Single(readAnswer.Items[0].NestedUpdates));
		}

		[Fact]
		public void InvokeCarriesByReferenceParameters()
		{
			InvokeRequestData invoke = new InvokeRequestData { IDOName = "SLItems", MethodName = "AddOnHand" };
			// The two-argument Add marks a parameter by reference; the one-argument Add does not.
			invoke.Parameters.Add("A-1", true);
			invoke.Parameters.Add(3m);

			InvokeRequestData read = RoundTripRequest<InvokeRequestData>(RequestType.Invoke, invoke);
			Assert.Equal("AddOnHand", read.MethodName);
			Assert.True(read.Parameters[0].ByRef);
			Assert.False(read.Parameters[1].ByRef);
			// The decimal 3m is carried as the text "3".
			Assert.Equal("3", read.Parameters[1].Value);

			// A response built from the request copies its parameters, so setting [0] here stands
			// in for the by-reference value the server hands back. GetReturnValue<int> parses the
			// "0".
			InvokeResponseData answer = new InvokeResponseData(read) { ReturnValue = "0" };
			answer.Parameters[0].Value = "13";
			InvokeResponseData readAnswer = RoundTripResponse<InvokeResponseData>(RequestType.Invoke, answer);
			Assert.Equal("13", readAnswer.Parameters[0].Value);
			Assert.Equal(0, readAnswer.GetReturnValue<int>());
		}

		[Fact]
		public void ErrorResponseBecomesTheErrorText()
		{
			IDOResponseEnvelope envelope = IDOResponseEnvelope.FromXml(
				"<IDOResponse ProtocolVersion=\"5.02\" SessionID=\"\"><ResponseHeader Type=\"LoadCollection\"><ErrorMessage>No such {collection}</ErrorMessage></ResponseHeader></IDOResponse>");

			Assert.Equal("No such {collection}", envelope.Responses[0].ErrorInfo.Message);
			// Asking for the payload of an error response throws an MGException carrying the same
			// message.
			MGException ex = Assert.Throws<MGException>(() => envelope.Responses[0].GetResponsePayload());
			Assert.Equal("No such {collection}", ex.Message);
		}

		[Fact]
		public void NormalizedTextOfDatesAndNulls()
		{
			DateTime date = new DateTime(2026, 12, 15, 13, 14, 15, 160);
			// Dates use the internal form yyyyMMdd HH:mm:ss.fff, and FromInternal parses it back
			// to the same value.
			Assert.Equal("20261215 13:14:15.160", MGType.ToInternal(date));
			Assert.Equal(date, MGType.FromInternal<DateTime>("20261215 13:14:15.160"));
			// null and DBNull both become the empty string, and an IDOPropertyValue made from null
			// holds an IDONull value.
			Assert.Equal("", MGType.ToInternal(null));
			Assert.Equal("", MGType.ToInternal(DBNull.Value));
			Assert.True(IDONull.IsNull(new IDOPropertyValue(null).Value));
			// The fallback 7 is returned both for empty text and for text that does not parse.
			Assert.Equal(7, MGType.FromInternal("", 7));
			Assert.Equal(7, MGType.FromInternal("x", 7));
			Assert.Equal("1.5", MGType.ToInternal(1.5m));
		}

		[Fact]
		public void LicensedModulesReadBackFromTheirXml()
		{
			LicensedModulesResponseData modules = new LicensedModulesResponseData();
			modules.Add(new LicensedModule("Inventory"));
			modules.Add(new LicensedModule("Purchasing"));

			LicensedModulesResponseData read = LicensedModulesResponseData.FromXml(modules.ToXml());
			Assert.Equal(new[] { "Inventory", "Purchasing" }, Enumerable.Range(0, read.Count).Select(i => read[i].Name));
			// An empty Modules element reads back as zero modules.
			Assert.Equal(0, LicensedModulesResponseData.FromXml("<Modules />").Count);
		}

		[Fact]
		public void ValidatorsParseAndFormatForTheClient()
		{
			// The text holds four validator entries. UNKNOWN is dropped, so three are parsed:
			// INCOLLECTION, IDOMETHOD and ININLINELIST.
			ValidatorList validators = ValidatorList.Parse("INCOLLECTION(IDO(SLItems)PROPERTY(Item)SETP(Desc=Description)ERRORMSG(No item)) UNKNOWN(x) "
				+ "IDOMETHOD(SLItems.Check(PARMS(VAR P(Item),RVAR 5,MESSAGE))) ININLINELIST(SETPROPFROMINLINE(Desc=2))");

			Assert.Equal(3, validators.Count);
			InCollectionValidator inCollection = Assert.IsType<InCollectionValidator>(validators[0]);
			Assert.Equal("No item", inCollection.ErrorMessage);
			// FormatClientDef prefixes the target of SETP with "row.", leaves PROPERTY(Item) bare
			// and keeps the error message.
			Assert.Equal("SLItems(PROPERTY(Item)SETP(row.Desc=Description)ERRORMSG(No item))", inCollection.FormatClientDef("row."));
			// Inside PARMS, only P() references get the prefix; the literal 5 and MESSAGE are left
			// as they are.
			Assert.Equal("SLItems.Check(PARMS(VAR P(row.Item),RVAR 5,MESSAGE))", validators[1].FormatClientDef("row."));
			Assert.Equal("SETPROPFROMINLINE(row.Desc=2)", validators[2].FormatClientDef("row."));
			// ToString output parses back to the same text.
			Assert.Equal(validators.ToString(), ValidatorList.Parse(validators.ToString()).ToString());
		}

		[Fact]
		public void InlineListFindsValuesInItsValueColumn()
		{
			// Entries are separated by commas and their columns by backslashes. DISPLAY gives
			// 1-based column indexes, and VALUE picks the column that FindValue searches.
			InlineList list = InlineList.Parse("ENTRIES(M\\Manufactured,P\\Purchased) DISPLAY(2, 1) VALUE(1)");

			Assert.Equal(2, list.RowCount);
			Assert.Equal(2, list.ColCount);
			Assert.Equal(new[] { 2, 1 }, list.DisplayIndex);
			// FindValue returns the 0-based row index: "P" is in row 1. "Purchased" lies in column
			// 2, not the value column, so the result is -1.
			Assert.Equal(1, list.FindValue("P"));
			Assert.Equal(-1, list.FindValue("Purchased"));
			// A list reparsed from its own ToString compares equal to the original.
			Assert.Equal(list, InlineList.Parse(list.ToString()));
			// VALUE(2) makes the second column the searched one, so "b" is found in row 0.
			Assert.Equal(0, InlineList.Parse("ENTRIES(a\\b) VALUE(2)").FindValue("b"));
		}

		[Fact]
		public void PayloadFactoryGivesTypedPayloads()
		{
			ImpersonateRequestData impersonate = new ImpersonateRequestData { UserName = "clerk" };
			// The factory rebuilds the typed payload from the raw request data.
			PayloadBase request = PayloadFactory.CreateRequestPayload(RequestType.Impersonate, new IDORequest(RequestType.Impersonate, impersonate).RequestData);
			Assert.Equal("clerk", Assert.IsType<ImpersonateRequestData>(request).UserName);
			// A heartbeat request yields no request payload, while its response, below, does.
			Assert.Null(PayloadFactory.CreateRequestPayload(RequestType.HeartbeatPulse, new IDORequest(RequestType.HeartbeatPulse, new HeartbeatPulseRequestData("S1")).RequestData));

			PayloadBase response = PayloadFactory.CreateResponsePayload(RequestType.GetRegisteredIDONames, new IDOResponse(RequestType.GetRegisteredIDONames, new GetIDONamesResponseData { IDONames = new[] { "SLItems" } }).ResponseData);
			Assert.Equal(new[] { "SLItems" }, Assert.IsType<GetIDONamesResponseData>(response).IDONames);
			PayloadBase pulse = PayloadFactory.CreateResponsePayload(RequestType.HeartbeatPulse, new IDOResponse(RequestType.HeartbeatPulse, new HeartbeatPulseResponseData { SessionID = "S1" }).ResponseData);
			Assert.Equal("S1", Assert.IsType<HeartbeatPulseResponseData>(pulse).SessionID);
		}

		[Fact]
		public void LicenseInfoCarriesItsStatus()
		{
			// The valid flag and the message survive the round trip.
			LicenseInfo read = (LicenseInfo)XmlSerializableObject.FromXml(typeof(LicenseInfo), new LicenseInfo(true, "Licensed").ToXml());
			Assert.True(read.IsValid);
			Assert.Equal("Licensed", read.Message);
			// An element with only a Status="valid" attribute reads back with IsValid false.
			Assert.False(((LicenseInfo)XmlSerializableObject.FromXml(typeof(LicenseInfo), "<License Status=\"valid\" />")).IsValid);
		}

		[Fact]
		public void ScriptResponseEchoesItsRequest()
		{
			ScriptRequest request = new ScriptRequest { Target = CommandTarget.Form, Command = ScriptCommand.Refresh, TargetID = "Items", Parameters = { "a", "b" } };
			ScriptRequest readRequest = ScriptRequest.FromXml(request.ToXml());
			// A response built from a request copies its command, target id and parameters; only
			// Success and Result are set here.
			ScriptResponse response = new ScriptResponse(readRequest) { Success = false, Result = "busy" };

			ScriptResponse read = ScriptResponse.FromXml(response.ToXml());
			Assert.Equal(ScriptCommand.Refresh, read.Command);
			Assert.Equal("Items", read.TargetID);
			Assert.Equal(new[] { "a", "b" }, read.Parameters);
			Assert.False(read.Success);
			Assert.Equal("busy", read.Result);
		}
	}
}
