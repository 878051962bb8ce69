// Marks the session "_session_<sessionID>" as alive (LastSeen) and returns the database clock
// (ms since 1970 UTC, the unit of _INF.Timestamp).
function keepSessionAlive(sessionID) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var now = Date.now();
    var query = {
        query: "SELECT * FROM c WHERE c.id = @id",
        parameters: [{ name: "@id", value: "_session_" + sessionID }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, docs) {
        if (err) throw err;
        if (docs.length === 0) throw new Error("Session " + sessionID + " not found");
        var session = docs[0];
        if (!session.LoginTime) session.LoginTime = now;
        session.LastSeen = now;
        var ok = collection.replaceDocument(session._self, session, {}, function (replaceErr) {
            if (replaceErr) throw replaceErr;
            response.setBody(now);
        });
        if (!ok) throw new Error("keepSessionAlive: replace not accepted");
    });
    if (!accepted) throw new Error("keepSessionAlive: query not accepted");
}
