''' <summary>
''' The texts that Form1 shows, in the six languages of Language_t.
''' </summary>
Public Class Language

    ''' <summary>
    ''' The order of these members is the order of the texts in every array below, because
    ''' getLangStr uses a member's value, EN 0 up to JP 5, as the array position. Reordering or
    ''' inserting a member without reordering each array would show the wrong language for every
    ''' message.
    ''' </summary>
    Public Enum Language_t
        EN
        IT
        DE
        SP
        FR
        JP
    End Enum

    ' Each index holds its text in the order of Language_t: EN, IT, DE, SP, FR, JP.
    Private Shared ReadOnly texts As New Dictionary(Of Integer, String()) From {
        {0, {"Searching for the headset...", "Ricerca della cuffia in corso...", "Headset wird gesucht...", "Buscando el auricular...", "Recherche du casque...", "ヘッドセットを検索しています..."}},
        {1, {"Headset not found.", "Cuffia non trovata.", "Headset nicht gefunden.", "Auricular no encontrado.", "Casque introuvable.", "ヘッドセットが見つかりません。"}},
        {3, {"Update cancelled.", "Aggiornamento annullato.", "Update abgebrochen.", "Actualización cancelada.", "Mise à jour annulée.", "アップデートを中止しました。"}},
        {6, {"Headset found.", "Cuffia trovata.", "Headset gefunden.", "Auricular encontrado.", "Casque trouvé.", "ヘッドセットが見つかりました。"}},
        {8, {"Download failed.", "Download non riuscito.", "Download fehlgeschlagen.", "La descarga ha fallado.", "Échec du téléchargement.", "ダウンロードに失敗しました。"}},
        {11, {"The headset already has the firmware of this date. Update anyway?", "La cuffia ha già il firmware di questa data. Aggiornare comunque?", "Das Headset hat bereits die Firmware dieses Datums. Trotzdem aktualisieren?", "El auricular ya tiene el firmware de esta fecha. ¿Actualizar de todos modos?", "Le casque a déjà le firmware de cette date. Mettre à jour quand même ?", "ヘッドセットには既にこの日付のファームウェアがあります。それでもアップデートしますか？"}},
        {12, {"Downloading...", "Download in corso...", "Download läuft...", "Descargando...", "Téléchargement...", "ダウンロード中..."}},
        {14, {"Restarting the headset in ", "Riavvio della cuffia tra ", "Neustart des Headsets in ", "Reiniciando el auricular en ", "Redémarrage du casque dans ", "ヘッドセットを再起動します: あと "}},
        {15, {" seconds...", " secondi...", " Sekunden...", " segundos...", " secondes...", " 秒..."}},
        {16, {"The firmware file is not valid.", "Il file del firmware non è valido.", "Die Firmware-Datei ist ungültig.", "El archivo del firmware no es válido.", "Le fichier du firmware n'est pas valide.", "ファームウェアファイルが無効です。"}},
        {17, {"The firmware file could not be checked.", "Impossibile verificare il file del firmware.", "Die Firmware-Datei konnte nicht geprüft werden.", "No se ha podido comprobar el archivo del firmware.", "Le fichier du firmware n'a pas pu être vérifié.", "ファームウェアファイルを確認できませんでした。"}},
        {19, {"This firmware is not for this headset.", "Questo firmware non è per questa cuffia.", "Diese Firmware ist nicht für dieses Headset.", "Este firmware no es para este auricular.", "Ce firmware n'est pas pour ce casque.", "このファームウェアはこのヘッドセット用ではありません。"}},
        {20, {"This firmware is older than the headset's. Install it anyway?", "Questo firmware è più vecchio di quello della cuffia. Installarlo comunque?", "Diese Firmware ist älter als die des Headsets. Trotzdem installieren?", "Este firmware es más antiguo que el del auricular. ¿Instalarlo de todos modos?", "Ce firmware est plus ancien que celui du casque. L'installer quand même ?", "このファームウェアはヘッドセットのものより古いです。それでもインストールしますか？"}},
        {21, {"Writing the settings...", "Scrittura delle impostazioni...", "Einstellungen werden geschrieben...", "Escribiendo la configuración...", "Écriture des paramètres...", "設定を書き込んでいます..."}},
        {22, {"Updating the ROM...", "Aggiornamento della ROM...", "ROM wird aktualisiert...", "Actualizando la ROM...", "Mise à jour de la ROM...", "ROMをアップデートしています..."}},
        {23, {"This firmware is older than the headset's and cannot be installed.", "Questo firmware è più vecchio di quello della cuffia e non può essere installato.", "Diese Firmware ist älter als die des Headsets und kann nicht installiert werden.", "Este firmware es más antiguo que el del auricular y no se puede instalar.", "Ce firmware est plus ancien que celui du casque et ne peut pas être installé.", "このファームウェアはヘッドセットのものより古いため、インストールできません。"}},
        {24, {"The headset refused the download.", "La cuffia ha rifiutato il download.", "Das Headset hat den Download abgelehnt.", "El auricular ha rechazado la descarga.", "Le casque a refusé le téléchargement.", "ヘッドセットがダウンロードを拒否しました。"}}
    }

    ''' <summary>
    ''' Looks up the index in the texts dictionary, then picks the language's entry from that array.
    ''' The indexes are sparse (0, 1, 3, 6, 8, 11 and so on), so an index with no entry throws
    ''' KeyNotFoundException instead of giving an empty text. A language value outside 0 to 5 throws
    ''' IndexOutOfRangeException. For example, DE with index 6 gives the third string of entry 6,
    ''' "Headset gefunden.".
    ''' </summary>
    Public Shared Function getLangStr(ByVal language As Language_t, ByVal index As Integer) As String
        ' Texts 14 and 15 are two halves: one ends with a space and the other starts with one, in
        ' every language. A count placed between them reads, for example, "Restarting the headset
        ' in 5 seconds...". Each array must keep exactly six entries, in enum order, for this
        ' lookup to hold.
        Return texts(index)(language)
    End Function

End Class
