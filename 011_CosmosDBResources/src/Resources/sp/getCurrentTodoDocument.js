// Returns the current version (DocumentStatus 1) of a document. datParts / infParts: "*" for the whole
// _DAT / _INF, or a comma-separated list of the fields to keep.
function getCurrentTodoDocument(documentID, datParts, infParts) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var query = {
        query: "SELECT * FROM c WHERE c._INF.DocumentID = @documentID AND c._INF.DocumentStatus = 1",
        parameters: [{ name: "@documentID", value: documentID }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, docs) {
        if (err) throw err;
        if (docs.length === 0) throw new Error("Document " + documentID + " not found");
        var doc = docs[0];
        doc._DAT = pick(doc._DAT, datParts);
        doc._INF = pick(doc._INF, infParts);
        response.setBody(doc);
    });
    if (!accepted) throw new Error("getCurrentTodoDocument: query not accepted");

    function pick(part, fields) {
        if (!part || !fields || fields === "*") return part;
        var picked = {};
        fields.split(",").forEach(function (f) {
            f = f.trim();
            if (f in part) picked[f] = part[f];
        });
        return picked;
    }
}
