// Creates every document of a JSON array (given as text or as array); the body is the number created, as text.
function bulkInsert(documents) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var docs = typeof documents === "string" ? JSON.parse(documents) : documents;
    var count = 0;
    createNext();

    function createNext() {
        if (count >= docs.length) {
            response.setBody(String(count));
            return;
        }
        var accepted = collection.createDocument(collection.getSelfLink(), docs[count], {}, function (err) {
            if (err) throw err;
            count++;
            createNext();
        });
        if (!accepted) response.setBody(String(count));
    }
}
