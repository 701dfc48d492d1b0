Imports System.IO
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Namespace FileManager
Public Class LocalFileManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Supprime un fichier local de façon sûre. 
    ''' - Optionnel : n'agit que si le chemin résolu est sous "allowedRoot" 
    ''' - Gère les fichiers en lecture seule 
    ''' - Retente quelques fois en cas de verrou 
    ''' - Envoie à la corbeille si demandé 
    ''' - Optionnel : supprime les dossiers parents vides jusqu'à "allowedRoot"
    ''' notes :
    ''' @filepath : le chemin [complet] du fichier à supprimer (concerne un fichier local uniquement)
    ''' @AllowedRoot chemin de base ou il peut se situer, peut être vide
    ''' @sendToRecycleBin envoi à la corbeille (plus safe que delete)
    ''' @maxRetries nombre de verification avant d'arreter
    ''' @retryDelayMs delais entre chaque essai
    ''' @pruneEmptyDirs, option pour aussi supprimer le dossier parent du fichier si il est vide après la suppression (on arrete avant si on atteint allowedroot)
    ''' </summary>
    Public Shared Sub RemoveLocalFileSafely(
    ByVal filePath As String,
    Optional ByVal allowedRoot As String = Nothing,
    Optional ByVal sendToRecycleBin As Boolean = True,
    Optional ByVal maxRetries As Integer = 3,
    Optional ByVal retryDelayMs As Integer = 250,
    Optional ByVal pruneEmptyDirs As Boolean = False
)

        ' 1) Valide le chemin 
        If String.IsNullOrWhiteSpace(filePath) Then Exit Sub

        ' Failures are never reported: an invalid path, a file outside the root, or a delete that
        ' keeps failing all just return. Callers that need the outcome must check File.Exists
        ' afterwards.
        Dim full As String
        Try
            ' On passe en chemin absolu pour éviter les gag / path traversal
            full = System.IO.Path.GetFullPath(filePath)
        Catch
            Exit Sub ' Chemin invalide : on n'insiste pas 
        End Try

        ' Déjà absent : rien à faire 
        If Not File.Exists(full) Then Exit Sub

        ' 2) Si une racine est imposée, vérifie qu'on reste dedans 
        If Not String.IsNullOrWhiteSpace(allowedRoot) Then
            ' Unlike filePath, an invalid allowedRoot is not caught here and throws to the caller.
            Dim rootFull As String = GetSafeFullDirectoryPath(allowedRoot)
            ' A file directly inside the root passes, because its folder equals the root.
            If Not IsPathWithinRoot(full, rootFull) Then
                ' On refuse de supprimer en dehors de la racine autorisée 
                Exit Sub
            End If
        End If

        ' 3) Retire l'attribut lecture seule si besoin (sinon File.Delete échoue) 
        Try
            ' If this fails, the delete below throws UnauthorizedAccessException and is retried,
            ' but the read-only attribute is not cleared again.
            Dim attrs As FileAttributes = File.GetAttributes(full)
            If (attrs And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                File.SetAttributes(full, attrs And Not FileAttributes.ReadOnly)
            End If
        Catch
            ' Ignore : si on n'y arrive pas, on retentera dans la boucle 
        End Try

        ' 4) Boucle de suppression avec quelques retries (au cas où un antivirus/processus bloque) 
        Dim tries As Integer = 0
        ' This allows up to maxRetries + 1 attempts with a sleep between them. With 3 and 250 ms
        ' that is 4 attempts and at most 750 ms of waiting. Sleep blocks the calling thread, so on
        ' the UI thread the window stops responding meanwhile.
        Do
            Try
                ' With DoNothing, cancelling the error dialog raises no exception. The file is
                ' still there, so it counts as a failed try.
                If sendToRecycleBin Then
                    ' Envoie à la corbeille (bien plus sûr qu'un delete direct) 
                    FileIO.FileSystem.DeleteFile(
                        full,
                        UIOption.OnlyErrorDialogs,
                        RecycleOption.SendToRecycleBin,
                        UICancelOption.DoNothing
                    )
                Else
                    ' Suppression « franche » (irrévocable) 
                    File.Delete(full)
                End If

                ' Si plus de fichier, c'est gagné 
                If Not File.Exists(full) Then Exit Do

                ' Toujours présent sans erreur : on compte aussi cet essai
                tries += 1
                If tries > maxRetries Then Exit Do
                Thread.Sleep(retryDelayMs)

            Catch Ex As IOException
                ' Fichier verrouillé ? On réessaie un peu 
                tries += 1
                If tries > maxRetries Then Exit Do
                Thread.Sleep(retryDelayMs)

            Catch Ex As UnauthorizedAccessException
                ' Permissions (NTFS, lecture seule résiduelle, etc.)
                tries += 1
                If tries > maxRetries Then Exit Do
                Thread.Sleep(retryDelayMs)

            Catch
                ' Autre erreur inattendue : on abandonne proprement 
                Exit Do
            End Try
        Loop

        ' 5) Nettoyage (optionnel) : supprime les dossiers parents vides
        '    Jusqu'à atteindre allowedRoot (sans jamais dépasser) 
        If pruneEmptyDirs Then
            ' This runs even if the deletion failed. The remaining file keeps its folder
            ' non-empty, so nothing is removed. Without allowedRoot the climb can go up to the
            ' drive root.
            Try
                PruneEmptyParentDirectories(System.IO.Path.GetDirectoryName(full), allowedRoot)
            Catch
                ' On ne bloque pas si la suppression de dossiers échoue 
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Retourne un chemin de dossier absolu et se termine par un séparateur 
    ''' Sert aux comparaisons StartsWith 
    ''' </summary>
    Private Shared Function GetSafeFullDirectoryPath(ByVal dir As String) As String
        Dim full As String = System.IO.Path.GetFullPath(If(dir, ""))
        ' The trailing separator stops prefix matches. Root C:\data\ does not match C:\data2\x,
        ' but a bare C:\data would.
        If Not full.EndsWith(System.IO.Path.DirectorySeparatorChar) AndAlso
       Not full.EndsWith(System.IO.Path.AltDirectorySeparatorChar) Then
            full &= System.IO.Path.DirectorySeparatorChar
        End If
        Return full
    End Function

    ''' <summary>
    ''' Vérifie que le fichier est dans la racine autorisée 
    ''' </summary>
    Private Shared Function IsPathWithinRoot(ByVal fileFullPath As String,
                                         ByVal rootFullPath As String) As Boolean
        ' The comparison ignores case, as Windows paths do. Any path error counts as outside the
        ' root.
        Try
            Dim fileDir As String = GetSafeFullDirectoryPath(System.IO.Path.GetDirectoryName(fileFullPath))
            Dim root As String = GetSafeFullDirectoryPath(rootFullPath)
            ' Le dossier du fichier doit commencer par la racine 
            Return fileDir.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Supprime successivement les dossiers parents vides, 
    ''' jusqu'à la racine autorisée (non incluse) 
    ''' </summary>
    Private Shared Sub PruneEmptyParentDirectories(ByVal startDir As String,
                                               ByVal allowedRoot As String)
        If String.IsNullOrEmpty(startDir) Then Exit Sub

        Dim stopAt As String = If(String.IsNullOrWhiteSpace(allowedRoot), Nothing, GetSafeFullDirectoryPath(allowedRoot))
        Dim dir As String = System.IO.Path.GetFullPath(startDir)

        ' The root itself and anything outside it are never deleted. Emptiness is checked before a
        ' non-recursive Delete, so an entry appearing in between makes Delete fail and the climb
        ' stop.
        Do While System.IO.Directory.Exists(dir)
            ' Évite de remonter au-delà de la racine autorisée 
            If Not stopAt Is Nothing Then
                Dim dirFull As String = GetSafeFullDirectoryPath(dir)
                If Not dirFull.StartsWith(stopAt, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(dirFull, stopAt, StringComparison.OrdinalIgnoreCase) Then
                    Exit Do
                End If
            End If

            ' Si le dossier n'est pas vide, on arrête 
            If System.IO.Directory.EnumerateFileSystemEntries(dir).Any() Then Exit Do

            Try
                System.IO.Directory.Delete(dir, False) ' False = pas récursif 
            Catch
                ' Impossible de le supprimer (droits, lock, etc.)
                Exit Do
            End Try

            ' Passe au parent 
            Dim parent As String = System.IO.Path.GetDirectoryName(dir)
            ' GetDirectoryName returns Nothing at a drive root, which ends the climb.
            If String.IsNullOrEmpty(parent) Then Exit Do
            dir = parent
        Loop
    End Sub
End Class
End Namespace
