// Deletes a document: every version of the DocumentID is marked Trashed (8) and stamped with the database
// clock in _INF.Timestamp, so watchers see the deletion. The body is the number of versions, as text.
function deleteTodoDocument(documentID) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var now = Date.now();
    var query = {
        query: "SELECT * FROM c WHERE c._INF.DocumentID = @documentID",
        parameters: [{ name: "@documentID", value: documentID }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, docs) {
        if (err) throw err;
        var count = 0;
        docs.forEach(function (doc) {
            doc._INF.DocumentStatus = 8;
            doc._INF.Timestamp = now;
            var ok = collection.replaceDocument(doc._self, doc, {}, function (replaceErr) {
                if (replaceErr) throw replaceErr;
                count++;
                response.setBody(String(count));
            });
            if (!ok) throw new Error("deleteTodoDocument: replace not accepted");
        });
        response.setBody(String(count));
    });
    if (!accepted) throw new Error("deleteTodoDocument: query not accepted");
}
